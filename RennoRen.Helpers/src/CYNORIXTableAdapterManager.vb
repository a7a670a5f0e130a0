' Loads and saves every table of a CYNORIXDataSet through the CYNORIXTableAdapter that indexing
' the dataset with each table returns. FillAllDataTable walks the tables forward or backward,
' depending on FillReversible, and fills each one with a supplied or default command. UpdateAll
' makes sure the adapters agree on one connection string and opens that connection, with a
' transaction if UseTransaction is set. It points every adapter at that connection and runs the
' inserted, updated and deleted rows through three helpers in the chosen order, accepting row
' changes only after the commit. On failure it rolls back and repairs the row states, and a
' Finally block hands each adapter back its cached connection and its AcceptChangesDuringUpdate
' setting.
Imports System.Data.Common
Imports System.Reflection
Public Class CYNORIXTableAdapterManager
    Inherits Global.System.ComponentModel.Component
    Private dbConnection As IDbConnection

    ''' <summary>
    ''' Chooses whether UpdateAll runs the insert pass or the update pass first; the delete pass
    ''' runs last in both orders.
    ''' </summary>
    Public Enum UpdateOrderOption
        InsertUpdateDelete = 0
        UpdateInsertDelete = 1
    End Enum

    ''' <summary>
    ''' When true, UpdateAll merges a copy of the dataset before saving, and on any failure clears
    ''' the dataset and merges that copy back in.
    ''' </summary>
    Private _BackupDataSetBeforeUpdate As Boolean


    Public Property BackupDataSetBeforeUpdate() As Boolean
        Get
            Return _BackupDataSetBeforeUpdate
        End Get
        Set
            _BackupDataSetBeforeUpdate = Value
        End Set
    End Property

#Region "Add Global object to store the Connection"
    Private _UpdateOrder As UpdateOrderOption
    ''' <summary>
    ''' When true, UpdateAll begins one transaction on the shared connection, commits it after all
    ''' three passes and rolls it back on any exception.
    ''' </summary>
    Private _UseTransaction As Boolean

    Public Property UpdateOrder() As UpdateOrderOption
        Get
            Return _UpdateOrder
        End Get
        Set
            _UpdateOrder = Value
        End Set
    End Property

    Public Property UseTransaction() As Boolean
        Get
            Return _UseTransaction
        End Get
        Set
            _UseTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' UpdateAll overwrites this with its argument on every call, then may set it to the first
    ''' adapter's connection; MatchTableAdapterConnection compares against whatever it holds.
    ''' </summary>
    Private _Connection As IDbConnection
    Public Property Connection() As IDbConnection
        Get
            Return _Connection
        End Get
        Set
            _Connection = value
        End Set
    End Property
#End Region

    Public Sub New(Optional bUseTransaction As Boolean = True)
        UseTransaction = True
        Connection = Nothing
        UseTransaction = bUseTransaction
    End Sub


    ''' <summary>
    ''' Creates one instance with transactions on the first time it is read and returns that same
    ''' instance on later reads.
    ''' </summary>
    Public Shared ReadOnly Property Manager() As CYNORIXTableAdapterManager
        Get
            If taManager Is Nothing Then
                taManager = New CYNORIXTableAdapterManager(True)
            End If
            Return taManager
        End Get
    End Property
    Private Shared taManager As CYNORIXTableAdapterManager = Nothing

    Protected Friend Function CreateDatasetInstance(taTableAdapter As CYNORIXTableAdapter) As CYNORIXDataSet
        ' Builds the dataset type name from this class's full name by replacing
        ' "DataSetTableAdapters.<class name>" with "DataSet". For example,
        ' "N.XDataSetTableAdapters.CYNORIXTableAdapterManager" becomes "N.XDataSet". It then
        ' creates that type by reflection from the same assembly, ignoring case.
        Dim dsReturn As CYNORIXDataSet = Assembly.GetAssembly(Me.[GetType]()).CreateInstance(Me.[GetType]().FullName.Replace("DataSetTableAdapters." + Me.GetType().Name, "DataSet"), True)
        ' The new dataset gets the passed adapter in slot 0 of its TableAdapters.
        dsReturn.TableAdapters(0) = taTableAdapter
        Return dsReturn
    End Function

    ''' <summary>
    ''' Match input connection to managed connection
    ''' </summary>
    ''' <param name="inputConnection">input connection</param>
    ''' <returns>if matched, return true, otherwise return false. if input connection is null, return true</returns>
    ''' <remarks></remarks>
    Protected Overridable Function MatchTableAdapterConnection(inputConnection As IDbConnection) As Boolean
        ' A null on either side counts as a match, so an adapter without a connection never
        ' triggers UpdateAll's ArgumentException.
        If Connection Is Nothing OrElse inputConnection Is Nothing Then
            Return True
        End If
        ' Only the connection strings are compared, ordinally and case-sensitively, so two
        ' separate connection objects with identical strings match.
        If String.Equals(Connection.ConnectionString, inputConnection.ConnectionString, StringComparison.Ordinal) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Update rows in top-down order.
    ''' </summary>
    ''' <param name="dataSet"></param>
    ''' <param name="allChangedRows"></param>
    ''' <param name="allAddedRows"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateUpdatedRows(dataSet As CYNORIXDataSet, allChangedRows As List(Of DataRow), allAddedRows As List(Of DataRow)) As Integer
        Dim updatedRows As DataRow()
        Dim taTableAdapter As CYNORIXTableAdapter
        Dim table As DataTable
        Dim result As Integer = 0
        For Each table In dataSet.Tables
            taTableAdapter = dataSet(table)
            If taTableAdapter IsNot Nothing Then
                ' ModifiedCurrent picks rows in the Modified state; because UpdateAll turns
                ' AcceptChangesDuringUpdate off, states from an earlier pass are still in place
                ' here.
                updatedRows = table.[Select](Nothing, Nothing, DataViewRowState.ModifiedCurrent)

                ' Drops rows already sent by the insert pass so they are not written twice; when
                ' this pass runs first, allAddedRows is still empty and nothing is dropped.
                updatedRows = GetRealUpdatedRows(updatedRows, allAddedRows)

                If updatedRows IsNot Nothing AndAlso updatedRows.Length > 0 Then
                    ' CYNORIXDataRow rows go to the overload that stamps their dates, as in Update.
                    result += If(updatedRows.All(Function(r) TypeOf r Is CYNORIXDataRow), taTableAdapter.AdapterUpdate(updatedRows.Cast(Of CYNORIXDataRow).ToArray()), taTableAdapter.AdapterUpdate(updatedRows))
                    ' Collected so that UpdateAll can call AcceptChanges on these rows only after
                    ' the commit.
                    allChangedRows.AddRange(updatedRows)
                End If
            End If
        Next
        updatedRows = Nothing
        table = Nothing
        GC.Collect()
        ' The total of rows that the adapters report as affected in this pass.
        Return result
    End Function

    ''' <summary>
    ''' Insert rows in top-down order.
    ''' </summary>
    ''' <param name="dataSet"></param>
    ''' <param name="allAddedRows"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateInsertedRows(dataSet As CYNORIXDataSet, allAddedRows As List(Of DataRow)) As Integer
        Dim addedRows As DataRow()
        Dim taTableAdapter As CYNORIXTableAdapter
        Dim table As DataTable
        Dim result As Integer = 0
        ' Each table that has an adapter gets one AdapterUpdate call with all of its added rows,
        ' in dataSet.Tables order.
        For Each table In dataSet.Tables
            taTableAdapter = dataSet(table)
            If taTableAdapter IsNot Nothing Then
                addedRows = table.[Select](Nothing, Nothing, DataViewRowState.Added)
                If addedRows IsNot Nothing AndAlso addedRows.Length > 0 Then
                    ' CYNORIXDataRow rows go to the overload that stamps their dates, as in Update.
                    result += If(addedRows.All(Function(r) TypeOf r Is CYNORIXDataRow), taTableAdapter.AdapterUpdate(addedRows.Cast(Of CYNORIXDataRow).ToArray()), taTableAdapter.AdapterUpdate(addedRows))
                    ' Recorded so the update pass can skip these rows and so UpdateAll can accept
                    ' them after commit or mark them Added again after a failure.
                    allAddedRows.AddRange(addedRows)
                End If
            End If
        Next
        addedRows = Nothing
        table = Nothing
        GC.Collect()
        Return result
    End Function
    ''' <summary>
    ''' Delete rows in bottom-up order.
    ''' </summary>
    ''' <param name="dataSet"></param>
    ''' <param name="allChangedRows"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateDeletedRows(dataSet As CYNORIXDataSet, allChangedRows As List(Of DataRow)) As Integer
        Dim deletedRows As DataRow()
        Dim taTableAdapter As CYNORIXTableAdapter
        Dim table As DataTable
        Dim result As Integer = 0
        For Each table In dataSet.Tables
            taTableAdapter = dataSet(table)
            If taTableAdapter IsNot Nothing Then
                deletedRows = table.[Select](Nothing, Nothing, DataViewRowState.Deleted)
                If deletedRows IsNot Nothing AndAlso deletedRows.Length > 0 Then
                    ' Deleted rows always go to the DataRow() overload, with no CYNORIXDataRow
                    ' check as in the other two passes.
                    result += taTableAdapter.AdapterUpdate(deletedRows)
                    ' Kept so that UpdateAll's AcceptChanges after the commit removes these rows
                    ' from their tables.
                    allChangedRows.AddRange(deletedRows)
                End If
            End If
        Next
        deletedRows = Nothing
        table = Nothing
        GC.Collect()
        Return result
    End Function

    ''' <summary>
    ''' Remove inserted rows that become updated rows after calling TableAdapter.Update(inserted rows) first
    ''' </summary>
    ''' <param name="updatedRows"></param>
    ''' <param name="allAddedRows">all inserted rows</param>
    ''' <returns>real updated rows that does not include inserted rows</returns>
    ''' <remarks></remarks>
    Protected Friend Function GetRealUpdatedRows(updatedRows As DataRow(), allAddedRows As List(Of DataRow)) As DataRow()
        Dim realUpdatedRows As New List(Of DataRow)()
        ' Null or empty input is returned as it came in.
        If updatedRows Is Nothing OrElse updatedRows.Length < 1 Then
            Return updatedRows
        End If
        If allAddedRows Is Nothing OrElse allAddedRows.Count < 1 Then
            ' With no inserted rows the original array is returned, not a copy.
            Return updatedRows
        End If
        For Each row As DataRow In updatedRows
            ' Each check scans the whole list, so the cost grows with the number of updated rows
            ' times the number of added rows.
            If Not allAddedRows.Contains(row) Then
                realUpdatedRows.Add(row)
            End If
        Next
        Return realUpdatedRows.ToArray
    End Function


    ''' <summary>
    ''' Fill all tables for DataSet
    ''' </summary>
    ''' <param name="dataSet">the tables of which dataset need to be filled with data</param>
    ''' <param name="dbConnection">the database connection for all tables</param>
    ''' <param name="colCommands">the array contains the command of each table in dataset</param>
    ''' <param name="bCalcValueColumns">optional parameter to specify that the fill process will calute all value columns or not</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function FillAllDataTable(dataSet As CYNORIXDataSet, Optional ByVal dbConnection As IDbConnection = Nothing, Optional ByVal colCommands As DbCommand() = Nothing, Optional bCalcValueColumns As Boolean = True) As Long
        Dim allFillRecordCount As Long = 0
        Dim iIndex As Integer = 0
        ' A null dataset, or one with no tables, fills nothing and returns 0.
        If Not dataSet Is Nothing AndAlso Not dataSet.Tables Is Nothing AndAlso dataSet.Tables.Count > 0 Then
            ' With FillReversible true the loop runs from the last table down to index 0,
            ' otherwise from 0 up; with three tables, a reversible fill visits 2, 1, 0.
            Dim iLastIndex As Integer = CInt(IIf(dataSet.FillReversible, dataSet.Tables.Count - 1, 0))
            Dim iFirstIndex As Integer = CInt(IIf(dataSet.FillReversible, 0, dataSet.Tables.Count - 1))
            Dim iStepIndex As Integer = CInt(IIf(dataSet.FillReversible, -1, 1))
            Dim table As DataTable
            Dim taTableAdapter As CYNORIXTableAdapter
            For iIndex = iLastIndex To iFirstIndex Step iStepIndex
                table = dataSet.Tables(iIndex)
                taTableAdapter = dataSet(table)

                If Not taTableAdapter Is Nothing Then
                    ' When no connection is passed, the first adapter visited that has a
                    ' connection supplies it for every later table.
                    If dbConnection Is Nothing Then
                        dbConnection = taTableAdapter.Connection
                    End If

                    ' Only adapters that lack a connection or have an empty connection string
                    ' receive the shared one; the rest keep their own.
                    If taTableAdapter.Connection Is Nothing OrElse String.IsNullOrEmpty(taTableAdapter.ConnectionString) Then
                        taTableAdapter.Connection = dbConnection
                    End If

                    'purpose: Get the value of specified command object in the array or the default command object
                    Dim sqlCommand As DbCommand = Nothing
                    ' Commands are matched by table position, not by visiting order; positions
                    ' beyond the array's length fall back to the adapter's DefaultCommand.
                    If Not colCommands Is Nothing AndAlso colCommands.Count > iIndex Then
                        sqlCommand = colCommands(iIndex)
                    Else
                        sqlCommand = taTableAdapter.DefaultCommand
                    End If

                    ' Record counts build up in a Long across all tables.
                    allFillRecordCount = Convert.ToInt64(allFillRecordCount + taTableAdapter.Fill(table, sqlCommand, bCalcValueColumns, True))
                End If
            Next
        End If
        Return allFillRecordCount
    End Function

    Public Overridable Function UpdateAll(dataSet As CYNORIXDataSet, Optional ByVal dbConnection As IDbConnection = Nothing) As Integer
        Dim result As Integer = 0
        Dim allChangedRows As New List(Of DataRow)()
        Dim allAddedRows As New List(Of DataRow)()

        Dim allAdapters As New List(Of DataAdapter)()
        Dim cachedConnections As New Dictionary(Of Object, IDbConnection)()
        Dim workConnection As IDbConnection = Nothing

        Dim transaction As IDbTransaction = Nothing

        'Init the connection object to updating object from the parameter
        Dim workConnectionOpened As Boolean = False

        ' With nothing to save, the method returns 0 before it touches Connection or any adapter.
        If dataSet Is Nothing OrElse Not dataSet.HasChanges() Then
            Return result
        End If

        ' The argument replaces any Connection left over from an earlier call, even when the
        ' argument is Nothing.
        Connection = dbConnection

        'scan all tables for dataset
        For Each table As DataTable In dataSet.Tables
            Dim taTableAdapter As CYNORIXTableAdapter = dataSet(table)

            ' While no connection is set, the first adapter with a non-empty connection string
            ' supplies it; every later adapter must then match it or the save stops before any
            ' connection is opened.
            If Connection Is Nothing AndAlso Not taTableAdapter Is Nothing AndAlso Not taTableAdapter.Connection Is Nothing AndAlso Not String.IsNullOrEmpty(taTableAdapter.Connection.ConnectionString) Then
                Connection = taTableAdapter.Connection
            ElseIf Not taTableAdapter Is Nothing AndAlso MatchTableAdapterConnection(taTableAdapter.Connection) = False Then
                Throw New ArgumentException("All TableAdapters managed by a TableAdapterManager must use the same connection string.")
            End If
        Next

        workConnection = Connection

        ' Neither the argument nor any adapter supplied a connection.
        If workConnection Is Nothing Then
            Throw New ApplicationException("All TableAdapters managed by a TableAdapterManager must use the same connection string.")
        End If

        ' A Broken connection is closed first so that the Closed check below reopens it.
        If (workConnection.State And ConnectionState.Broken) = ConnectionState.Broken Then
            workConnection.Close()
        End If
        If workConnection.State = ConnectionState.Closed Then
            workConnection.Open()
            ' Marks that this call opened the connection, so Finally closes it only in that case;
            ' a connection that was already open stays open.
            workConnectionOpened = True
        End If
        If UseTransaction Then
            'begin transaction
            transaction = workConnection.BeginTransaction()
            If transaction Is Nothing Then
                Throw New ApplicationException("The transaction cannot begin. The current data connection does not support transactions or the current state is not allowing the transaction to begin.")
            End If
        End If

        Dim backupDataSet As CYNORIXDataSet = Nothing
        If BackupDataSetBeforeUpdate Then
            backupDataSet = New CYNORIXDataSet()
            ' Merge copies the rows together with their row states, which is what the failure path
            ' restores.
            backupDataSet.Merge(dataSet)
        End If

        Try
            ' ---- Prepare for update -----------
            '
            For Each table As DataTable In dataSet.Tables
                Dim taTableAdapter As CYNORIXTableAdapter = dataSet(table)
                If Not taTableAdapter Is Nothing Then
                    ' Keyed by adapter instance; the Finally block restores only the adapters
                    ' recorded here.
                    cachedConnections.Add(taTableAdapter, taTableAdapter.Connection)
                    ' workConnection and transaction are cast to the adapter's provider types, so
                    ' a connection of another provider throws InvalidCastException, which the
                    ' Catch below handles.
                    If taTableAdapter.ConnectionIsSql() Then
                        taTableAdapter.Connection = CType(workConnection, System.Data.SqlClient.SqlConnection)
                        taTableAdapter.Transaction = CType(transaction, System.Data.SqlClient.SqlTransaction)
                    Else
                        taTableAdapter.Connection = CType(workConnection, OleDb.OleDbConnection)
                        taTableAdapter.Transaction = CType(transaction, OleDb.OleDbTransaction)
                    End If
                    If taTableAdapter.Adapter.AcceptChangesDuringUpdate Then
                        ' With this off, row states survive each pass, so later passes and the
                        ' GetRealUpdatedRows filter still see them and nothing is accepted before
                        ' commit; only adapters changed here are listed for restoring.
                        taTableAdapter.Adapter.AcceptChangesDuringUpdate = False
                        allAdapters.Add(taTableAdapter.Adapter)
                    End If
                End If
            Next
            '
            ' ---- Perform updates -----------
            '
            If UpdateOrder = UpdateOrderOption.UpdateInsertDelete Then
                result += UpdateUpdatedRows(dataSet, allChangedRows, allAddedRows)
                result += UpdateInsertedRows(dataSet, allAddedRows)
            Else
                result += UpdateInsertedRows(dataSet, allAddedRows)
                result += UpdateUpdatedRows(dataSet, allChangedRows, allAddedRows)
            End If
            result += UpdateDeletedRows(dataSet, allChangedRows)
            '
            ' ---- Commit updates -----------
            '
            If UseTransaction Then
                ' Commit sits inside the Try, so a failed commit still leads to rollback and row
                ' repair instead of accepting changes.
                transaction.Commit()
            End If

            If allAddedRows.Count > 0 Then
                Dim rows As DataRow() = New DataRow(allAddedRows.Count - 1) {}
                allAddedRows.CopyTo(rows)
                For i As Integer = 0 To rows.Length - 1
                    rows(i).AcceptChanges()
                Next
            End If
            ' Holds both updated and deleted rows; accepting a deleted row detaches it from its
            ' table.
            If allChangedRows.Count > 0 Then
                Dim rows As DataRow() = New DataRow(allChangedRows.Count - 1) {}
                allChangedRows.CopyTo(rows)
                For i As Integer = 0 To rows.Length - 1
                    rows(i).AcceptChanges()
                Next
            End If
        Catch ex As Exception
            'Add roll back update
            If (UseTransaction) Then
                transaction.Rollback()
            End If
            If BackupDataSetBeforeUpdate Then
                ' Clearing and merging the backup brings back the rows and row states as they were
                ' before the save began.
                dataSet.Clear()
                GC.Collect()
                dataSet.Merge(backupDataSet)
            Else
                ' Without a backup only the inserted rows are reset: SetAdded works only on
                ' Unchanged rows, so AcceptChanges comes first, and a retry inserts them again;
                ' updated and deleted rows keep their states.
                If allAddedRows.Count > 0 Then
                    Dim rows As DataRow() = New DataRow(allAddedRows.Count - 1) {}
                    allAddedRows.CopyTo(rows)
                    For Each row As DataRow In rows
                        row.AcceptChanges()
                        row.SetAdded()
                    Next
                End If
            End If
            ' The original exception reaches the caller after the rollback and the row repair.
            Throw ex
        Finally
            'If Openning is set by the system, close it
            If workConnectionOpened Then
                workConnection.Close()
            End If
            ' Each adapter gets back its cached connection and loses the shared transaction,
            ' whether saving worked or failed. An adapter the prepare loop never reached has
            ' nothing to give back.
            For Each table As DataTable In dataSet.Tables
                Dim taTableAdapter As CYNORIXTableAdapter = dataSet(table)
                If Not taTableAdapter Is Nothing AndAlso cachedConnections.ContainsKey(taTableAdapter) Then
                    If taTableAdapter.ConnectionIsSql() Then
                        taTableAdapter.Connection = CType(cachedConnections(taTableAdapter), System.Data.SqlClient.SqlConnection)
                    Else
                        taTableAdapter.Connection = CType(cachedConnections(taTableAdapter), OleDb.OleDbConnection)
                    End If
                    taTableAdapter.Transaction = Nothing
                End If
            Next

            ' Only adapters that had AcceptChangesDuringUpdate turned on before the save get it
            ' back.
            If allAdapters.Count > 0 Then
                Dim adapters As DataAdapter() = New DataAdapter(allAdapters.Count - 1) {}
                allAdapters.CopyTo(adapters)
                For Each adapter As DataAdapter In adapters
                    adapter.AcceptChangesDuringUpdate = True
                Next
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sort rows with a self reference. Rows will be sorted so that children are handled first (or last if childFirst is set to false) Sort is a no-op if relation is null or rows doesn't contain at least two rows.
    ''' </summary>
    ''' <param name="rows"></param>
    ''' <param name="relation"></param>
    ''' <param name="childFirst"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub SortSelfReferenceRows(rows As DataRow(), relation As DataRelation, childFirst As Boolean)
        ' The comparer orders only ancestor and descendant pairs; unrelated rows compare equal,
        ' and Array.Sort is not stable, so their relative order may change.
        Array.Sort(Of DataRow)(rows, New SelfReferenceComparer(relation, childFirst))
    End Sub

    ''' <summary>
    ''' Compares two rows of one self-referencing relation by whether one sits somewhere above the
    ''' other in the parent chain.
    ''' </summary>
    Private Class SelfReferenceComparer
        Inherits Object
        Implements IComparer(Of DataRow)

        Private reRelation As DataRelation

        ''' <summary>
        ''' -1 when childFirst is set, so a descendant compares as less than its ancestor and sorts
        ''' before it; +1 reverses that.
        ''' </summary>
        Private iChildFirst As Integer

        Friend Sub New(relation As DataRelation, childFirst As Boolean)
            reRelation = relation
            If childFirst Then
                iChildFirst = -1
            Else
                iChildFirst = 1
            End If
        End Sub 'New

        Private Function IsChildAndParent(child As DataRow, parent As DataRow) As Boolean
            ' Walks up the Default-version parent chain and stops at the top, on coming back to
            ' child through a cycle, or on reaching parent.
            Dim newParent As DataRow = child.GetParentRow(reRelation, DataRowVersion.[Default])
            While newParent IsNot Nothing AndAlso Not Object.ReferenceEquals(newParent, child) AndAlso Not Object.ReferenceEquals(newParent, parent)
                newParent = newParent.GetParentRow(reRelation, DataRowVersion.[Default])
            End While

            If newParent Is Nothing Then
                ' When the Default chain ends without reaching parent, the walk is repeated over
                ' Original versions, so a row whose parent link has changed still counts under its
                ' former ancestors.
                newParent = child.GetParentRow(reRelation, DataRowVersion.Original)
                While newParent IsNot Nothing AndAlso Not Object.ReferenceEquals(newParent, child) AndAlso Not Object.ReferenceEquals(newParent, parent)
                    newParent = newParent.GetParentRow(reRelation, DataRowVersion.Original)
                End While
            End If

            ' True only when a walk stopped at parent; stopping at child through a cycle or at the
            ' top gives False.
            If Object.ReferenceEquals(newParent, parent) Then
                Return True
            End If
            Return False
        End Function 'IsChildAndParent

        Public Function Compare(row1 As DataRow, row2 As DataRow) As Integer Implements IComparer(Of DataRow).Compare
            If Object.ReferenceEquals(row1, row2) Then
                Return 0
            End If
            ' Null rows sort before any real row.
            If row1 Is Nothing Then
                Return -1
            End If
            If row2 Is Nothing Then
                Return 1
            End If

            'Is row1 the child or grandchild of row2
            If IsChildAndParent(row1, row2) Then
                ' For example, with childFirst true and row1 a grandchild of row2, this returns
                ' -1, so row1 goes first.
                Return iChildFirst
            ElseIf IsChildAndParent(row2, row1) Then
                Return -1 * iChildFirst
            End If
            ' Rows with no ancestor link either way compare as equal.
            Return 0
        End Function 'Compare
    End Class 'SelfReferenceComparer
End Class
