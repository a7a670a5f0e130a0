Imports System.Data.Common
Imports RennoRen.Helpers.CYNORIXSequenceCounterDataSetTableAdapters

''' <summary>
''' Tabell som innehåller data till systemets sekvensnummer.
''' </summary>
Public Class CYNORIXSequenceCounter

    ''' <summary>
    ''' One adapter and one data table serve every caller in the process, so a connection string
    ''' set through the adapter applies to all later sequence lookups.
    ''' </summary>
    Protected Shared taAdapter As CYNORIXSequenceCounterTableAdapter = Nothing
    Protected Shared dtTable As CYNORIXSequenceCounterDataTable = Nothing
    Private Shared ReadOnly oSyncLock As New Object
    ''' <summary>
    ''' Get reference to sequence counter table adapter.
    ''' </summary>
    ''' <value>Returns a reference to sequence countertable adapter.</value>
    ''' <returns>Returns a reference to sequence countertable adapter.</returns>
    ''' <remarks>Implements a singleton pattern for reference to table adapter.</remarks>
    Public Shared ReadOnly Property Adapter() As CYNORIXSequenceCounterTableAdapter
        Get
            ' Created on first use and kept, so later reads return the same instance.
            If taAdapter Is Nothing Then
                taAdapter = New CYNORIXSequenceCounterTableAdapter()
            End If
            Return taAdapter
        End Get
    End Property

    ''' <summary>
    ''' Get reference to sequence counter data table.
    ''' </summary>
    ''' <value>Returns a reference to sequence counter data table.</value>
    ''' <returns>Returns a reference to sequence counter data table.</returns>
    ''' <remarks>Implements a singleton pattern for reference to data table.</remarks>
    Public Shared ReadOnly Property Table() As CYNORIXSequenceCounterDataTable
        Get
            ' Created on first use and kept; every sequence lookup fills and searches this
            ' same table.
            If dtTable Is Nothing Then
                dtTable = New CYNORIXSequenceCounterDataTable()
            End If
            Return dtTable
        End Get
    End Property

    ''' <summary>
    ''' Get or set connection string.
    ''' </summary>
    ''' <value>Sets connection string.</value>
    ''' <returns>Returns current connection string.</returns>
    Public Shared Property ConnectionString() As String
        Get
            ' Reading or writing the connection string creates the shared adapter if it does
            ' not exist yet.
            Return (Adapter.ConnectionString)
        End Get
        Set(ByVal value As String)
            Adapter.ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Antigen hämta eller filla på tabellen eller hitta en rad om den redan finns i tabellen.
    ''' </summary>
    ''' <param name="dcSequence">Tabellens namn och kolumn namn tillsammans bildar sekvensnumrets namn.</param>
    ''' <returns>Radreferens om det finns, eller en ny ifall funktionen lyckades.</returns>
    ''' <remarks>Fills table from the database.</remarks>
    Private Shared Function FillAndFindBySequenceName(ByVal dcSequence As CYNORIXSequenceCounterColumn) As DataRow

        ' Returns the counter row for the column's sequence and adds one to the table when the
        ' database has none. Returns Nothing when dcSequence is Nothing. The adapter is read
        ' through its field, so Adapter or ConnectionString must have been touched first, as
        ' GetNextSequenceCounter does.
        Dim drRow As CYNORIXSequenceCounterDataRow = Nothing
        Dim strSequenceName As String = Nothing

        Try

            '************************
            '* Sök fram sekvenstalet i tabellen. Om det inte finns så låter vi det saknas.
            '************************
            If dcSequence IsNot Nothing Then

                strSequenceName = dcSequence.SequenceName
                ' With no explicit sequence name, the name is the table name and source column
                ' joined by a dot. For example, table "Orders" with column "OrderNo" gives
                ' "Orders.OrderNo".
                If String.IsNullOrEmpty(strSequenceName) Then
                    strSequenceName = dcSequence.Table.TableName & "." & dcSequence.SourceName
                End If

                '************************
                '* Fyll tabellen med värden från databasen
                '************************
                taAdapter.Fill(Table, Nothing, True, False)

                '************************
                '* Om tabellen innehar något värde. Sök fram posten. 
                '************************
                If (Table.Rows IsNot Nothing AndAlso Table.Rows.Count >= 1) Then
                    ' The table is refilled above on every call, so the row found reflects the
                    ' database as of this call. The conflict retries in GetNextSequenceCounter
                    ' depend on that.
                    drRow = Table.FindRow(strSequenceName)
                End If

                If (drRow Is Nothing) Then
                    ' A sequence not yet stored starts with the start value and step kept in
                    ' the column's extended properties.
                    drRow = Table.AddRow(strSequenceName, CType(dcSequence.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SequenceStart), Long), CType(dcSequence.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SequenceStep), Integer))
                End If

            End If

        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger().ErrorException("Fel vid hämta sekvensräknare med namn. ", ex)
            Throw ex
        End Try

        Return drRow

    End Function

    ''' <summary>
    ''' Hämta det högsta sekvensnumret från den anropande tabellen.
    ''' </summary>
    ''' <param name="taCallingAdapter">Anropet från tabell eller från sekvensobjekt.</param>
    ''' <param name="dcSequence">Tabellens namn och kolumn namn tillsammans bildar sekvensnumrets namn.</param>
    ''' <returns>Det högsta sekvensnumret eller noll om inget finns.</returns>
    Private Shared Function GetMaxSequenceCounter(ByVal taCallingAdapter As CYNORIXTableAdapter, ByVal dcSequence As CYNORIXSequenceCounterColumn) As Long

        ' Returns the largest value already stored in the sequence column of the column's own
        ' table. Returns 0 when the table is empty or every value is null.
        Dim cmdCommand As DbCommand
        Dim strSQL As String
        Dim uiSequence As ULong = 0

        Try
            If taCallingAdapter.ConnectionIsSql Then
                ' The SQL Server branch uses ISNULL and the other branch uses IIF. Both turn a
                ' null maximum into 0 instead of returning null.
                strSQL = "SELECT ISNULL(MAX([" & dcSequence.SourceName & "]), 0) AS MAX_SEQUENCE FROM [" & dcSequence.Table.TableName & "]"
            Else
                strSQL = "SELECT MAX(IIF([" & dcSequence.SourceName & "] IS NULL, 0, " & dcSequence.SourceName & ")) AS MAX_SEQUENCE FROM [" & dcSequence.Table.TableName & "]"
            End If

            If Not String.IsNullOrEmpty(strSQL) Then
                cmdCommand = taCallingAdapter.CreateCommand(strSQL, Nothing)

                If (cmdCommand IsNot Nothing) Then
                    uiSequence = CType(taCallingAdapter.ExecuteScalar(cmdCommand, uiSequence), ULong)
                End If

            End If

        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger().ErrorException("Fel vid hämta maxvärde sekvensräknare. ", ex)
            Throw ex
        End Try

        Return CType(uiSequence, Long)

    End Function

    ''' <summary>
    ''' Hämta sekvensnummer under tiden sekvens tabellen är låst.
    ''' </summary>
    ''' <param name="taCallingAdapter">Adapter for the caller.</param>
    ''' <param name="dcSequence">Tabellens namn och kolumn namn tillsammans bildar sekvensnumrets namn.</param>
    ''' <param name="iNumberOfRows">Antal sekvenser per poster.</param>
    ''' <param name="iStepValue">Sekvens stegningsvärde.</param>
    ''' <param name="bGetMax">Kontrollera maxvärdet innan returnering av nytt värde.</param>
    ''' <returns>Sekvensnumret.</returns>
    Public Shared Function GetNextSequenceCounter(ByVal taCallingAdapter As CYNORIXTableAdapter, ByVal dcSequence As CYNORIXSequenceCounterColumn, ByVal iNumberOfRows As Integer, ByRef iStepValue As Integer, Optional ByRef bGetMax As Boolean = False) As Long

        ' Advances the sequence by iNumberOfRows steps, saves it and returns the first number of
        ' the reserved block. The caller's connection string is copied first, which also creates
        ' the shared adapter that FillAndFindBySequenceName reads.
        Dim drRow As CYNORIXSequenceCounterDataRow = Nothing

        ' One draw at a time in this process: every draw refills and changes the shared table
        ' through the shared adapter.
        SyncLock oSyncLock

            Try

                '************************
                '* Sätt anslutningssträngen innan vi börjar.
                '************************
                ConnectionString = taCallingAdapter.ConnectionString

                '************************
                '* Sök upp sekvensraden.
                '************************
                drRow = FillAndFindBySequenceName(dcSequence)

                ' With bGetMax the stored counter is replaced by the column's current maximum
                ' before advancing, so the next value is computed from the highest value actually
                ' saved.
                If bGetMax Then
                    drRow.CounterValue = GetMaxSequenceCounter(taCallingAdapter, dcSequence)
                End If

                drRow.NextSequence(iNumberOfRows, iStepValue)

                Try
                    '************************
                    '* Tillåt att ett helt nytt värde hämtas till nästa post.
                    '************************
                    Adapter.AdapterUpdate(drRow)
                    ' Marks the saved row unchanged, so the shared table does not send it again on
                    ' a later update.
                    drRow.AcceptChanges()
                Catch exRepetition As Exception
                    '************************
                    '* Om det uppstår konflikter. Sök fram nya värden och generera nytt nästa värde.
                    '************************
                    drRow = FillAndFindBySequenceName(dcSequence)
                    ' Any exception from the first save is treated as a conflict. The row is
                    ' reloaded from the database and advanced again from the fresh value.
                    drRow.NextSequence(iNumberOfRows, iStepValue)

                    Try
                        Adapter.AdapterUpdate(drRow)
                        drRow.AcceptChanges()
                    Catch exMaxRepetition As Exception
                        '************************
                        '* Tillåt emellanåt att det hämtas ett värde direkt från tabellen i brist på annan metodik.
                        '************************
                        drRow = FillAndFindBySequenceName(dcSequence)
                        ' After a second failure, the counter is rebuilt from the column's maximum
                        ' in the data table before the last attempt. A third failure is not caught
                        ' here; it reaches the outer handler, which logs and rethrows.
                        drRow.CounterValue = GetMaxSequenceCounter(taCallingAdapter, dcSequence)

                        drRow.NextSequence(iNumberOfRows, iStepValue)

                        Adapter.AdapterUpdate(drRow)
                        drRow.AcceptChanges()

                    End Try
                End Try

            Catch ex As Exception
                NLog.LogManager.GetCurrentClassLogger().ErrorException("Fel vid beräkna nästa värde på sekvensräknaren. ", ex)
                Throw ex
            End Try

            Return drRow.CounterValue - (iNumberOfRows - 1) * iStepValue

        End SyncLock

    End Function

End Class
