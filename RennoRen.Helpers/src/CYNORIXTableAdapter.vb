''' <summary>
''' Basklass för egna hämtningsklasser.
''' </summary>
Public MustInherit Class CYNORIXTableAdapter
    Inherits ComponentModel.Component
    ''' <summary>
    ''' Parameter names shared by the text builders and the parameter code. CreateSpecialCommand and
    ''' CreateParentJoinCommand write the two paging names into SQL text. AddCommand adds matching
    ''' parameters when a text contains both, and GetDataPage finds them and moves the window.
    ''' CreateLatestWhereCommand writes the date name instead of a literal when asked for a
    ''' parameter.
    ''' </summary>
    Protected Const PAR_START_ROW_INDEX As String = "@StartRowIndex"
    Protected Const PAR_MAX_PAGING_ROWS As String = "@MaxPagingRows"
    Protected Const PAR_LATEST_DATE As String = "@LatestDate"
    ''' <summary>
    ''' Catch blocks that log use this logger and then rethrow the same exception object, so the
    ''' caller still sees the failure.
    ''' </summary>
    Private _logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Maps a column's .NET type to the SQL Server parameter type for GetSqlDbType. Unsigned types
    ''' map to the signed SQL type of the same width, and Decimal maps to Money. A type missing
    ''' here, such as TimeSpan, is not an error: the lookup throws and GetSqlDbType answers Variant.
    ''' </summary>
    Private dicSqlDbTypes As Dictionary(Of Type, SqlDbType) = _
        New Dictionary(Of Type, SqlDbType) From { _
        {GetType(Boolean), SqlDbType.Bit}, _
        {GetType(Byte), SqlDbType.TinyInt}, _
        {GetType(Char), SqlDbType.Char}, _
        {GetType(DateTime), SqlDbType.DateTime}, _
        {GetType(Decimal), SqlDbType.Money}, _
        {GetType(Double), SqlDbType.Float}, _
        {GetType(Int32), SqlDbType.Int}, _
        {GetType(Int64), SqlDbType.BigInt}, _
        {GetType(Object), SqlDbType.Variant}, _
        {GetType(SByte), SqlDbType.TinyInt}, _
        {GetType(Int16), SqlDbType.SmallInt}, _
        {GetType(Single), SqlDbType.Real}, _
        {GetType(String), SqlDbType.NVarChar}, _
        {GetType(UInt32), SqlDbType.Int}, _
        {GetType(UInt64), SqlDbType.BigInt}, _
        {GetType(UInt16), SqlDbType.SmallInt}, _
        {GetType(Byte()), SqlDbType.Binary}, _
        {GetType(Guid), SqlDbType.UniqueIdentifier}}
    ''' <summary>
    ''' The OLE DB counterpart, read by GetOleDbType and keyed on the same eighteen types. Unlike
    ''' the SQL map, unsigned types keep unsigned OLE DB types and strings map to VarChar. There is
    ''' no length rule, so long strings stay VarChar.
    ''' </summary>
    Private dicOleDbTypes As Dictionary(Of Type, OleDb.OleDbType) = _
        New Dictionary(Of Type, OleDb.OleDbType) From { _
        {GetType(Boolean), OleDb.OleDbType.Boolean}, _
        {GetType(Byte), OleDb.OleDbType.TinyInt}, _
        {GetType(Char), OleDb.OleDbType.[Char]}, _
        {GetType(DateTime), OleDb.OleDbType.[Date]}, _
        {GetType(Decimal), OleDb.OleDbType.Decimal}, _
        {GetType(Double), OleDb.OleDbType.[Double]}, _
        {GetType(Int32), OleDb.OleDbType.[Integer]}, _
        {GetType(Int64), OleDb.OleDbType.BigInt}, _
        {GetType(Object), OleDb.OleDbType.Variant}, _
        {GetType(SByte), OleDb.OleDbType.TinyInt}, _
        {GetType(Int16), OleDb.OleDbType.SmallInt}, _
        {GetType(Single), OleDb.OleDbType.[Single]}, _
        {GetType(String), OleDb.OleDbType.VarChar}, _
        {GetType(UInt32), OleDb.OleDbType.UnsignedInt}, _
        {GetType(UInt64), OleDb.OleDbType.UnsignedBigInt}, _
        {GetType(UInt16), OleDb.OleDbType.UnsignedSmallInt}, _
        {GetType(Byte()), OleDb.OleDbType.Binary}, _
        {GetType(Guid), OleDb.OleDbType.Guid}}
    ''' <summary>
    ''' Empty means the adapter has no string of its own, and the ConnectionString getter then falls
    ''' back to the shared default. The setter stores strings only after they pass through
    ''' FixConnectionString.
    ''' </summary>
    Private sConnectionString As String = ""
    ''' <summary>
    ''' Backing table for DefaultTable, created or accepted once. The command builders read its
    ''' columns and their extended properties.
    ''' </summary>
    Private dtTable As DataTable = Nothing
    ''' <summary>
    ''' The connection object handed to every command built here. InitConnection replaces it with a
    ''' new object when the adapter's string changes, and commands built earlier keep the object
    ''' they were given.
    ''' </summary>
    Protected dbConnection As Common.DbConnection = Nothing
    Protected dbTransaction As Common.DbTransaction = Nothing
    ''' <summary>
    ''' Select commands. Slot 0 is the default select when InitCommandCollection built the array,
    ''' and AddCommand appends further commands. The array's element type follows the provider, so
    ''' an SqlCommand array only takes SqlCommand elements; storing an OleDbCommand in it throws
    ''' ArrayTypeMismatchException.
    ''' </summary>
    Protected dbCommandCollection() As Common.DbCommand = Nothing
    ''' <summary>
    ''' Export selects. Slot 0 is ExportCommand, and FillAllExportData replaces the whole array with
    ''' one command per data set table.
    ''' </summary>
    Private dbExportCollection() As Common.DbCommand = Nothing
    ''' <summary>
    ''' Built by InitAdapter on first use of Adapter. FillDataTable sets its SelectCommand to the
    ''' command last used for a fill, and GetDataPage later reads it from there to move the paging
    ''' window.
    ''' </summary>
    Protected WithEvents dbAdapter As Common.DbDataAdapter = Nothing
    Property AlwaysUpdateAllColumns As Boolean = True
    ''' <summary>
    ''' When True, Fill and FillAll empty their target before loading. GetData never clears.
    ''' </summary>
    Property ClearBeforeFill As Boolean = True
    ''' <summary>
    ''' These two remember the options of the last Fill, so GetDataPage can refill with the same
    ''' ones. GetData resets them too.
    ''' </summary>
    Protected Friend Property CommandFillAll As Boolean = False
    Protected Friend Property CommandCalcValues As Boolean = True
    ''' <summary>
    ''' Shared by every adapter in the process and created on first request. A default connection
    ''' string set through one adapter is therefore seen by every adapter that has no string of its
    ''' own. Subclasses can override GetSettings to use their own settings object.
    ''' </summary>
    Private Shared oDefaultSettings As CYNORIXDataManagerSettings = Nothing
    Protected Overridable Function GetSettings() As CYNORIXDataManagerSettings
        If oDefaultSettings Is Nothing Then
            oDefaultSettings = New CYNORIXDataManagerSettings
        End If
        Return oDefaultSettings
    End Function
    ''' <summary>
    ''' When AutoEnablePaging is set and a fill brings back more rows than MaxPagingRows,
    ''' FillDataTable turns EnablePaging on. EnablePaging only changes select text that
    ''' CreateSpecialCommand builds afterwards; commands already built keep their form.
    ''' </summary>
    Property AutoEnablePaging As Boolean = False
    Property EnablePaging As Boolean = False
    Property MaxPagingRows As UInt16 = 65535

    ''' <summary>
    ''' Tag tak på TableAdapter, en instans om inte en lästs in från dataset
    ''' </summary>
    Protected Friend ReadOnly Property Adapter As Common.DbDataAdapter
        Get
            ' InitAdapter reads DefaultTable and Connection, so the first read of Adapter can also
            ' create the default table, its command collection and the connection.
            If dbAdapter Is Nothing Then
                InitAdapter()
            End If
            Return dbAdapter
        End Get
    End Property

    ''' <summary>
    ''' Tag eller ange anslutningssträng.
    ''' </summary>
    Property ConnectionString As String
        Get
            Dim sRetVal As String
            ' The default string is run through FixConnectionString on every read, because
            ' DefaultConnectionString can change at any time through the shared settings.
            If String.IsNullOrEmpty(sConnectionString) Then
                sRetVal = FixConnectionString(DefaultConnectionString)
            Else
                sRetVal = sConnectionString
            End If
            Return sRetVal
        End Get
        Set(value As String)
            ' An empty or Nothing value is ignored, so a string once set can't be cleared back to
            ' the default through this setter. An unchanged value is skipped before fixing.
            If Not String.IsNullOrEmpty(value) AndAlso value <> sConnectionString Then
                sConnectionString = FixConnectionString(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag eller ange default anslutningssträng.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Overridable Property DefaultConnectionString As String
        Get
            ' Reads and writes go to the shared settings object, not to this instance.
            Return GetSettings.DefaultConnectionString
        End Get
        Set(value As String)
            GetSettings.DefaultConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Tag connection, en instans om inte en lästs in från dataset
    ''' </summary>
    Friend Property Connection As Common.DbConnection
        Get
            ' Each read runs InitConnection. That call swaps in a new connection object when
            ' ConnectionString differs from the current object's string.
            InitConnection()
            Return dbConnection
        End Get
        Set(value As Common.DbConnection)
            ' The given object is not stored. Its string is copied, and the adapter and command
            ' collection are rebound to it.
            CopyConnection(value)
        End Set
    End Property

    ''' <summary>
    ''' Tag eller ange transaction, nyindraget på TableAdapter
    ''' </summary>
    Friend Property Transaction As Common.DbTransaction
        Get
            Return dbTransaction
        End Get
        Set(value As Common.DbTransaction)
            ' The transaction is pushed onto every select command and onto the three update
            ' commands. Reading CommandCollection and Adapter here can build them first, so
            ' setting a transaction also initialises the adapter. Commands created later through
            ' CreateCommand or AddCommand don't receive it.
            dbTransaction = value
            For i As Integer = 0 To CommandCollection.Length - 1
                CommandCollection(i).Transaction = dbTransaction
            Next
            If Adapter IsNot Nothing Then
                If Adapter.DeleteCommand IsNot Nothing Then
                    Adapter.DeleteCommand.Transaction = dbTransaction
                End If
                If Adapter.InsertCommand IsNot Nothing Then
                    Adapter.InsertCommand.Transaction = dbTransaction
                End If
                If Adapter.UpdateCommand IsNot Nothing Then
                    Adapter.UpdateCommand.Transaction = dbTransaction
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag kommando-arrayen
    ''' </summary>
    Protected Friend ReadOnly Property CommandCollection() As Common.DbCommand()
        Get
            ' An empty array counts as unbuilt. InitCommandCollection adds its command through
            ' AddCommand, which creates a one-slot array when the field is Nothing.
            If dbCommandCollection Is Nothing OrElse dbCommandCollection.Count < 1 Then
                InitCommandCollection()
            End If
            Return dbCommandCollection
        End Get
    End Property

    ''' <summary>
    ''' Tag defaultkommandot
    ''' </summary>
    Protected Friend ReadOnly Property DefaultCommand() As Common.DbCommand
        Get
            ' Slot 0 holds the default select when InitCommandCollection built the collection. A
            ' command added with AddCommand before that would sit in slot 0 instead, and the
            ' getter would then not build the default select.
            Return CommandCollection(0)
        End Get
    End Property

    ''' <summary>
    ''' Tag eller ange export-kommando-arrayen
    ''' </summary>
    Protected Friend Property ExportCollection() As Common.DbCommand()
        Get
            ' Never returns Nothing: an unset collection is replaced by an empty array, so
            ' ExportCommand can test Count without a null check.
            If dbExportCollection Is Nothing Then
                dbExportCollection = {}
            End If
            Return dbExportCollection
        End Get
        Set(array As Common.DbCommand())
            dbExportCollection = array
        End Set
    End Property

    ''' <summary>
    ''' Tag eller ange defaultväxlingskommandot
    ''' </summary>
    Protected Friend Property ExportCommand() As Common.DbCommand
        Get
            ' Returns Nothing while no export command has been set.
            If ExportCollection.Count < 1 Then
                Return Nothing
            Else
                Return ExportCollection(0)
            End If
        End Get
        Set(dbCommand As Common.DbCommand)
            ' An empty collection is grown to one slot first. Passing the property ByRef to
            ' Array.Resize makes Visual Basic write the resized array back through the setter. A
            ' non-empty collection only has slot 0 replaced and keeps its other commands.
            If ExportCollection.Count < 1 Then
                Array.Resize(ExportCollection, ExportCollection.Length + 1)
            End If
            ExportCollection(0) = dbCommand
        End Set
    End Property

    ''' <summary>
    ''' Tag eller ange defaulttabell, en instans om inte en lästs in från dataset
    ''' </summary>
    Protected Friend Overridable Property DefaultTable As DataTable
        Get
            ' The table is stored before InitCommandCollection runs. The command builders read
            ' DefaultTable again while they work, and those nested reads then find the table
            ' instead of creating it again.
            If dtTable Is Nothing Then
                dtTable = CreateTableInstance()
                InitCommandCollection()
            End If
            Return dtTable
        End Get
        Set(table As DataTable)
            ' A table is accepted only while none is set. A later assignment is ignored, apart
            ' from rebuilding an empty command collection.
            If dtTable Is Nothing Then
                dtTable = table
                InitCommandCollection()
            End If
            If dbCommandCollection Is Nothing OrElse dbCommandCollection.Count < 1 Then
                InitCommandCollection()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lista och eller sätt ändlig tillståndskolumnen
    ''' </summary>
    Private Property FiniteStateColumn As CYNORIXFiniteStateColumn

    ''' <summary>
    ''' Lista och eller sätt sekvensräknarkolumnen
    ''' </summary>
    Private Property SequenceColumn As CYNORIXSequenceCounterColumn

    ''' <summary>
    ''' Lista och eller sätt skapad-kolumnen
    ''' </summary>
    Private ReadOnly Property CreatedDateColumn As CYNORIXDataColumn
        Get
            ' Scans the default table on every read. Returns Nothing when no column is flagged.
            Return GetCreatedDateColumn(DefaultTable)
        End Get
    End Property

    ''' <summary>
    ''' Lista och eller sätt  ändrad/revisionsdatum-kolumnen
    ''' </summary>
    Private ReadOnly Property RevisionDateColumn As CYNORIXDataColumn
        Get
            Return GetRevisionDateColumn(DefaultTable)
        End Get
    End Property

    ''' <summary>
    ''' Initierar ny instans
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initierar ny instans, m.h.a. anslutningssträng.
    ''' </summary>
    Public Sub New(sConnectionString As String, Optional bClearBeforeFill As Boolean = True)
        ' The string goes straight into the field, not through the ConnectionString setter, so
        ' FixConnectionString is not applied here and the getter returns the string as given.
        MyBase.New()
        Me.sConnectionString = sConnectionString
        Me.ClearBeforeFill = bClearBeforeFill
    End Sub

#Region "Specifika param-metoder"
    ''' <summary>
    ''' Hämtar lämplig sqldbtype
    ''' </summary>
    Private Function GetSqlDbType(sysType As Type, iLength As Integer) As SqlDbType
        ' Strings longer than 4000 characters become NText, 4000 being the largest NVarChar size.
        ' A MaxLength of -1, the DataColumn value for no set limit, stays NVarChar. A type missing
        ' from the map, or a Nothing type, makes the dictionary throw, and the result falls to
        ' Variant.
        Try
            If sysType Is GetType(String) AndAlso iLength > 4000 Then
                Return SqlDbType.NText
            Else
                Return dicSqlDbTypes(sysType)
            End If
        Catch ex As Exception
            Return SqlDbType.Variant
        End Try
    End Function

    ''' <summary>
    ''' Hämtar lämplig oledbtype
    ''' </summary>
    Private Function GetOleDbType(sysType As Type, iLength As Integer) As OleDb.OleDbType
        ' The length is not used. Unmapped or Nothing types fall to Variant through the caught
        ' exception.
        Try
            Return dicOleDbTypes(sysType)
        Catch ex As Exception
            Return OleDb.OleDbType.Variant
        End Try
    End Function

    ''' <summary>
    ''' Skapar ny parameter för kolumn.
    ''' </summary>
    Protected Function NewParameter(ByVal sParamName As String, ByVal col As Data.DataColumn, ByVal rowVersion As Data.DataRowVersion) As Common.DbParameter
        ' Builds an input parameter bound to the column. Its size comes from MaxLength and its
        ' nullability from AllowDBNull; precision and scale are 0, SourceColumn is the column
        ' name, and there is no value. When Update runs the command, the data adapter reads each
        ' row's value from that source column in the given row version.
        If ConnectionIsSql() Then
            Return New SqlClient.SqlParameter(sParamName, GetSqlDbType(col.DataType, col.MaxLength), col.MaxLength, Data.ParameterDirection.Input, col.AllowDBNull, 0, 0, col.ColumnName, rowVersion, Nothing)
        Else
            Return New OleDb.OleDbParameter(sParamName, GetOleDbType(col.DataType, col.MaxLength), col.MaxLength, Data.ParameterDirection.Input, col.AllowDBNull, 0, 0, col.ColumnName, rowVersion, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Skapar ny parameter.
    ''' </summary>
    Protected Function NewParameter(ByVal sParamName As String, ByVal sysType As Type) As Common.DbParameter
        ' A typed parameter with no size or source column. It is used for values set directly,
        ' such as the paging and latest-date parameters.
        If ConnectionIsSql() Then
            Return New SqlClient.SqlParameter(sParamName, GetSqlDbType(sysType, 0))
        Else
            Return New OleDb.OleDbParameter(sParamName, GetOleDbType(sysType, 0))
        End If
    End Function

    ''' <summary>
    ''' Kopierar parameter
    ''' </summary>
    Protected Function CopyParameter(ByVal dbParameter As Common.DbParameter) As Common.DbParameter
        ' Rebuilds a parameter for the current provider. The .NET type is found by prefixing
        ' System. to the DbType name, so DbType.Int32 gives System.Int32 and then SqlDbType.Int. A
        ' name with no such type, such as AnsiString, gives Nothing from Type.GetType and ends as
        ' Variant. Value, direction, source column and row version are carried over.
        If dbParameter Is Nothing Then
            Return Nothing
        ElseIf ConnectionIsSql() Then
            Return New SqlClient.SqlParameter(dbParameter.ParameterName, GetSqlDbType(Type.GetType("System." & dbParameter.DbType.ToString), dbParameter.Size), dbParameter.Size, dbParameter.Direction, dbParameter.SourceColumnNullMapping, 0, 0, dbParameter.SourceColumn, dbParameter.SourceVersion, dbParameter.Value)
        Else
            Return New OleDb.OleDbParameter(dbParameter.ParameterName, GetOleDbType(Type.GetType("System." & dbParameter.DbType.ToString), dbParameter.Size), dbParameter.Size, dbParameter.Direction, dbParameter.SourceColumnNullMapping, 0, 0, dbParameter.SourceColumn, dbParameter.SourceVersion, dbParameter.Value)
        End If
    End Function
#End Region

#Region "Initiering av TableAdapter"
    ''' <summary>
    ''' Initierar ny instans
    ''' </summary>
    Protected Friend Overridable Function CreateInstance() As CYNORIXTableAdapter
        ' Creates a new object of this adapter's concrete type from its own assembly, matching the
        ' full name without regard to case. The type therefore needs a parameterless constructor,
        ' and the result carries none of this instance's state.
        Return CType(Reflection.Assembly.GetAssembly(Me.GetType).CreateInstance(Me.GetType.FullName, True), CYNORIXTableAdapter)
    End Function

    ''' <summary>
    ''' Initierar ny tabellinstans
    ''' </summary>
    Protected Friend Function CreateTableInstance() As DataTable
        Dim dtRetVal As DataTable = Nothing
        Try
            ' Derives the table type by name, so
            ' "App.OrdersDataSetTableAdapters.OrdersTableAdapter" gives "App.OrdersDataTable". An
            ' untyped empty table is used when creation throws or finds no such type.
            dtRetVal = If(CType(Reflection.Assembly.GetAssembly(Me.GetType).CreateInstance(Me.GetType.FullName.Replace("DataSetTableAdapters." & Me.GetType.Name, "DataTable"), True), DataTable), New DataTable())
        Catch ex As Exception
            ' A name without the DataSetTableAdapters pattern also ends here. Replace leaves such
            ' a name unchanged, so the adapter type itself is created, and the cast to DataTable
            ' throws.
            dtRetVal = New DataTable()
        End Try
        Return dtRetVal
    End Function

    ''' <summary>
    ''' Initierar ny datasetinstans
    ''' </summary>
    Public Function CreateDatasetInstance(Optional taTableAdapter As CYNORIXTableAdapter = Nothing) As CYNORIXDataSet
        ' The data set type is named from the adapter's full name, as CreateTableInstance does, so
        ' "App.OrdersDataSetTableAdapters.OrdersTableAdapter" gives "App.OrdersDataSet".
        Dim dsDataSet As CYNORIXDataSet = CType(Reflection.Assembly.GetAssembly(Me.GetType).CreateInstance(Me.GetType.FullName.Replace("DataSetTableAdapters." & Me.GetType.Name, "DataSet"), True), CYNORIXDataSet)
        ' IIf evaluates both arguments but picks the given adapter when there is one, otherwise
        ' this one, and puts it in the data set's first adapter slot. There is no catch here. When
        ' no type matches the name, CreateInstance yields Nothing and this line throws
        ' NullReferenceException.
        dsDataSet.TableAdapters(0) = CType(IIf(taTableAdapter Is Nothing, Me, taTableAdapter), CYNORIXTableAdapter)
        Return dsDataSet
    End Function
#End Region

#Region "Kopiering av TableAdapter"
    ''' <summary>
    ''' Returns a command for the current provider bound to the given connection, or Nothing for
    ''' Nothing. A probe command of the provider's type decides which path runs. An old command that
    ''' already has that type name is kept and only rebound, so its parameters and transaction stay
    ''' as they were. Otherwise text, type, timeout and every parameter, copied through
    ''' CopyParameter, go into the new command.
    ''' </summary>
    Private Function CopyCommand(ByVal dbOldCommand As Common.DbCommand, ByVal dbConnection As Common.DbConnection) As Common.DbCommand
        Dim dbCommand As Common.DbCommand = Nothing
        If dbOldCommand IsNot Nothing Then
            If ConnectionIsSql() Then
                dbCommand = New SqlClient.SqlCommand
            Else
                dbCommand = New OleDb.OleDbCommand
            End If
            If dbCommand.GetType.Name = dbOldCommand.GetType.Name Then ' Helt lika, bevar befintlig
                dbCommand = dbOldCommand
            Else ' Typen var olika, kopiera egenskaper
                dbCommand.CommandText = dbOldCommand.CommandText
                dbCommand.CommandType = dbOldCommand.CommandType
                dbCommand.CommandTimeout = dbOldCommand.CommandTimeout
                For Each dbParameter As Common.DbParameter In dbOldCommand.Parameters
                    dbCommand.Parameters.Add(CopyParameter(dbParameter))
                Next
            End If
            dbCommand.Connection = dbConnection
        End If
        Return dbCommand
    End Function

    Private Sub CopyConnection(ByVal dbConnection As Common.DbConnection)
        Dim adapter As Common.DbDataAdapter
        Dim cmdcol() As Common.DbCommand
        Dim tblmap As Common.DataTableMapping
        Dim i As Integer = 0
        ' The string is taken first because ConnectionIsSql and the Adapter getter below read it.
        ' Choosing the adapter type before this would follow the old provider.
        Me.ConnectionString = dbConnection.ConnectionString
        If Me.ConnectionIsSql() Then
            adapter = New SqlClient.SqlDataAdapter
        Else
            adapter = New OleDb.OleDbDataAdapter
        End If
        ' Reading Adapter here builds it through InitAdapter when none exists yet. A matching type
        ' keeps the current adapter. Otherwise each table mapping is removed before it is added to
        ' the new adapter, because ADO.NET lets a mapping belong to only one collection.
        If adapter.GetType.Name = Me.Adapter.GetType.Name Then
            adapter = dbAdapter
        Else
            Do While dbAdapter.TableMappings.Count > 0
                tblmap = dbAdapter.TableMappings(0)
                dbAdapter.TableMappings.Remove(tblmap)
                adapter.TableMappings.Add(tblmap)
            Loop
        End If
        ' The update commands are read from the old adapter before the swap below. They are bound
        ' to the connection object passed in, not to dbConnection.
        adapter.InsertCommand = CopyCommand(dbAdapter.InsertCommand, dbConnection)
        adapter.DeleteCommand = CopyCommand(dbAdapter.DeleteCommand, dbConnection)
        adapter.UpdateCommand = CopyCommand(dbAdapter.UpdateCommand, dbConnection)
        Me.dbAdapter = adapter
        ' Only a collection that is already built gets converted; an unbuilt one is created later
        ' by InitCommandCollection for the new provider. The new array is typed to the provider's
        ' command class, and each entry goes through CopyCommand.
        If dbCommandCollection IsNot Nothing Then
            If Me.ConnectionIsSql() Then
                ' Visual Basic array bounds are upper bounds, so Count - 1 gives one slot per command.
                cmdcol = New SqlClient.SqlCommand(dbCommandCollection.Count - 1) {}
            Else
                cmdcol = New OleDb.OleDbCommand(dbCommandCollection.Count - 1) {}
            End If
            For i = 0 To dbCommandCollection.Count - 1
                cmdcol(i) = CopyCommand(dbCommandCollection(i), dbConnection)
            Next i
            dbCommandCollection = cmdcol
        End If
    End Sub
#End Region

#Region "Skapa datakommando-kolletionerna m.m."
    ''' <summary>
    ''' Skapar dataadapter och tillhörande kommandon 
    ''' </summary>
    Protected Friend Sub InitAdapter()
        ' Builds the data adapter and its DELETE, INSERT and UPDATE texts from the default table's
        ' extended properties; each phase logs and rethrows on failure. The mapping ties the
        ' source table name Table, which DbDataAdapter.Fill gives the first result set, to the
        ' default table. It also ties each selectable column's source name to its column name.
        Dim tblmap As New Common.DataTableMapping()
        Dim col As DataColumn
        Dim sWhere As String
        Dim sValues As String
        Try
            tblmap.SourceTable = "Table"
            tblmap.DataSetTable = DefaultTable.TableName
            For Each col In DefaultTable.Columns
                ' Extended property values are used as flags and names through late binding. A
                ' missing property is Nothing, which converts to False here.
                If col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.Selectable) Then
                    tblmap.ColumnMappings.Add(col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName), col.ColumnName)
                End If
            Next
            ' All four objects follow the provider that ConnectionIsSql picks. NewParameter asks
            ' the same question, so the parameters added later match the command's parameter
            ' collection.
            If ConnectionIsSql() Then
                dbAdapter = New SqlClient.SqlDataAdapter
                dbAdapter.DeleteCommand = New SqlClient.SqlCommand
                dbAdapter.InsertCommand = New SqlClient.SqlCommand
                dbAdapter.UpdateCommand = New SqlClient.SqlCommand
            Else
                dbAdapter = New OleDb.OleDbDataAdapter
                dbAdapter.DeleteCommand = New OleDb.OleDbCommand
                dbAdapter.InsertCommand = New OleDb.OleDbCommand
                dbAdapter.UpdateCommand = New OleDb.OleDbCommand
            End If
            ' Lagrar tabellmappningen i adapter
            dbAdapter.TableMappings.Add(tblmap)
        Catch ex As Exception
            _logger.ErrorException("Fel initiering av adapter.", ex)
            Throw ex
        End Try
        Try
            sWhere = ""
            ' Raderingskommandot
            dbAdapter.DeleteCommand.Connection = Connection
            dbAdapter.DeleteCommand.CommandText = ""
            ' The WHERE lists every primary key column by its source name, compared with a
            ' parameter named after the column. A key column Id with source name OrderId in table
            ' Orders gives DELETE FROM [Orders] WHERE [OrderId] = @Id. The table name is the
            ' DataTable's name, not a source name. Without a primary key the text stays empty.
            For Each col In DefaultTable.PrimaryKey
                sWhere += IIf(String.IsNullOrEmpty(sWhere), "", " AND ") + "[" + col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]" + " = @" + col.ColumnName
                dbAdapter.DeleteCommand.Parameters.Add(NewParameter("@" & col.ColumnName, col, DataRowVersion.Current))
            Next
            If Not String.IsNullOrEmpty(sWhere) Then
                dbAdapter.DeleteCommand.CommandText = "DELETE FROM [" & DefaultTable.TableName & "] WHERE " & sWhere
            End If
            dbAdapter.DeleteCommand.CommandType = CommandType.Text
        Catch ex As Exception
            _logger.ErrorException("Fel vid skapa kommandosträng för borttag. " & DebugCommandString(dbAdapter.DeleteCommand), ex)
            Throw ex
        End Try
        Try
            sValues = ""
            ' Lägg till-kommandot
            dbAdapter.InsertCommand.Connection = Connection
            dbAdapter.InsertCommand.CommandText = ""
            ' Insertable columns fill the column list by source name and the VALUES list by
            ' column-named parameters, both in column order. Columns Name and Qty with source
            ' names CustName and Qty give INSERT INTO [Orders] ([CustName], [Qty]) VALUES (@Name,
            ' @Qty). With no insertable column the text stays empty.
            For Each col In DefaultTable.Columns
                If col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.Insertable) Then
                    dbAdapter.InsertCommand.CommandText += IIf(String.IsNullOrEmpty(dbAdapter.InsertCommand.CommandText), "", ", ") + "[" + col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]"
                    dbAdapter.InsertCommand.Parameters.Add(NewParameter("@" & col.ColumnName, col, DataRowVersion.Current))
                    sValues += IIf(String.IsNullOrEmpty(sValues), "", ", ")
                    sValues &= "@" & col.ColumnName
                End If
            Next
            If Not String.IsNullOrEmpty(dbAdapter.InsertCommand.CommandText) Then
                dbAdapter.InsertCommand.CommandText = "INSERT INTO [" & DefaultTable.TableName & "] (" & dbAdapter.InsertCommand.CommandText & ") VALUES (" & sValues & ")"
            End If
            dbAdapter.InsertCommand.CommandType = CommandType.Text
        Catch ex As Exception
            _logger.ErrorException("Fel vid skapa kommandosträng för tillägg. " & DebugCommandString(dbAdapter.InsertCommand), ex)
            Throw ex
        End Try
        Try
            sWhere = ""
            ' Uppdatera-kommandot
            dbAdapter.UpdateCommand.Connection = Connection
            dbAdapter.UpdateCommand.CommandText = ""
            ' SET takes the updateable columns that are not in the primary key, and the key
            ' columns then form the WHERE. Parameters are added in the order their placeholders
            ' appear: SET first, then the key, then the original created date. That order matters
            ' to providers that bind parameters by position.
            For Each col In DefaultTable.Columns
                If col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.Updateable) And Array.IndexOf(DefaultTable.PrimaryKey, col) < 0 Then
                    dbAdapter.UpdateCommand.CommandText += IIf(String.IsNullOrEmpty(dbAdapter.UpdateCommand.CommandText), "", ", ") + "[" + col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]" + " = "
                    dbAdapter.UpdateCommand.CommandText &= "@" & col.ColumnName
                    dbAdapter.UpdateCommand.Parameters.Add(NewParameter("@" & col.ColumnName, col, DataRowVersion.Current))
                End If
            Next
            For Each col In DefaultTable.PrimaryKey
                sWhere += IIf(String.IsNullOrEmpty(sWhere), "", " AND ") + "[" + col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]" + " = @" + col.ColumnName
                dbAdapter.UpdateCommand.Parameters.Add(NewParameter("@" & col.ColumnName, col, DataRowVersion.Current))
            Next
            ' When the table has a created-date column, the WHERE also requires that the stored
            ' created date still equals the row's original one. NULL on either side reads as the
            ' SQL minimum date, so two NULLs compare equal. A row whose created date changed in
            ' the database then matches nothing, and the data adapter reports that as a
            ' concurrency error.
            Dim dcCreatedDate As CYNORIXDataColumn = CreatedDateColumn
            If dcCreatedDate IsNot Nothing Then
                sWhere += IIf(String.IsNullOrEmpty(sWhere), "", " AND ")
                If ConnectionIsSql() Then
                    sWhere += "ISNULL([" + dcCreatedDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]" + ", " + CYNORIXDataRow.SQL_MIN_DATE.ToShortDateString + ") = ISNULL(@Original_" + dcCreatedDate.ColumnName + "," + CYNORIXDataRow.SQL_MIN_DATE.ToShortDateString + ")"
                Else
                    sWhere += "IIF([" + dcCreatedDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]" + " IS NULL, " + CYNORIXDataRow.SQL_MIN_DATE.ToShortDateString + ", " + "[" + dcCreatedDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + "]" + ") = IIF(@Original_" + dcCreatedDate.ColumnName + " IS NULL, " + CYNORIXDataRow.SQL_MIN_DATE.ToShortDateString + ", @Original_" + dcCreatedDate.ColumnName + ")"
                End If
                dbAdapter.UpdateCommand.Parameters.Add(NewParameter("@Original_" & dcCreatedDate.ColumnName, dcCreatedDate, DataRowVersion.Original))
            End If
            ' No updateable column means no SET list, so the text stays empty even when a WHERE
            ' was built.
            If Not String.IsNullOrEmpty(dbAdapter.UpdateCommand.CommandText) Then
                dbAdapter.UpdateCommand.CommandText = "UPDATE [" & DefaultTable.TableName & "] SET " & dbAdapter.UpdateCommand.CommandText
                If Not String.IsNullOrEmpty(sWhere) Then
                    dbAdapter.UpdateCommand.CommandText &= " WHERE " & sWhere
                End If
            End If
            dbAdapter.UpdateCommand.CommandType = CommandType.Text
        Catch ex As Exception
            _logger.ErrorException("Fel vid skapa kommandosträng för uppdatera. " & DebugCommandString(dbAdapter.UpdateCommand), ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Skapar kommandoobjekt
    ''' </summary>
    Protected Friend Function CreateCommand(ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing) As Common.DbCommand
        ' Creates an ad hoc command of the provider's type on the adapter's connection. Parameters
        ' are added as the same objects, not copies. They must therefore be of the provider's
        ' parameter class and must not still belong to another command's collection, which ADO.NET
        ' rejects.
        Dim dbCommand As Common.DbCommand
        If ConnectionIsSql() Then
            dbCommand = New SqlClient.SqlCommand
        Else
            dbCommand = New OleDb.OleDbCommand
        End If
        dbCommand.Connection = Connection
        dbCommand.CommandText = sCommandText
        dbCommand.CommandType = CommandType.Text
        If colParameters IsNot Nothing Then
            For Each param As Object In colParameters
                dbCommand.Parameters.Add(param)
            Next
        End If
        Return dbCommand
    End Function

    ''' <summary>
    ''' Skapar kommandoobjekt och lägger till kollektion.
    ''' </summary>
    Protected Friend Function AddCommand(ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing) As Common.DbCommand
        ' The first command creates a one-slot array typed to the provider. Later calls grow the
        ' array by one, unless its last slot is empty, in which case that slot is reused. With a
        ' select and one export command present, the next call resizes the array to three and puts
        ' the new command at index 2.
        If dbCommandCollection Is Nothing Then
            If ConnectionIsSql() Then
                dbCommandCollection = New SqlClient.SqlCommand(0) {}
            Else
                dbCommandCollection = New OleDb.OleDbCommand(0) {}
            End If
        ElseIf dbCommandCollection(dbCommandCollection.Length - 1) IsNot Nothing Then
            Array.Resize(dbCommandCollection, dbCommandCollection.Length + 1)
        End If
        Dim dbCommand As Common.DbCommand = CreateCommand(sCommandText, colParameters)

        ' Paging parameters are added only when the text names both, as paged text from
        ' CreateSpecialCommand or CreateParentJoinCommand does. The text must not be Nothing,
        ' since Contains is called on it. Parameters passed in are reused, but their values are
        ' reset to a start of 0 and a size of MaxPagingRows. The first fill therefore returns rows
        ' 1 to MaxPagingRows.
        If dbCommand IsNot Nothing AndAlso _
                sCommandText.Contains(PAR_START_ROW_INDEX) AndAlso sCommandText.Contains(PAR_MAX_PAGING_ROWS) Then

            Dim startrowindexparam As Common.DbParameter
            If dbCommand.Parameters IsNot Nothing AndAlso dbCommand.Parameters.Contains(PAR_START_ROW_INDEX) Then
                startrowindexparam = dbCommand.Parameters(PAR_START_ROW_INDEX)
            Else
                startrowindexparam = NewParameter(PAR_START_ROW_INDEX, GetType(Long))
                dbCommand.Parameters.Add(startrowindexparam)
            End If

            Dim maxpagingrowsparam As Common.DbParameter
            If dbCommand.Parameters IsNot Nothing AndAlso dbCommand.Parameters.Contains(PAR_MAX_PAGING_ROWS) Then
                maxpagingrowsparam = dbCommand.Parameters(PAR_MAX_PAGING_ROWS)
            Else
                maxpagingrowsparam = NewParameter(PAR_MAX_PAGING_ROWS, GetType(Long))
                dbCommand.Parameters.Add(maxpagingrowsparam)
            End If

            startrowindexparam.Value = 0
            maxpagingrowsparam.Value = MaxPagingRows
        End If

        ' The new command goes into the last slot, which the branch above created, emptied by
        ' resizing, or found empty.
        dbCommandCollection(dbCommandCollection.Length - 1) = dbCommand

        Return dbCommand
    End Function

    ''' <summary>
    ''' Skapar ett vanligt select-kommando med satta egenskaper.
    ''' </summary>
    ''' <remarks>Obs! Alla strängar i alla versaler (med utom vald)!</remarks>
    Protected Function CreateSpecialCommand(Optional bDefaultSelect As Boolean = True, Optional sColumnPrefix As String = Nothing, Optional sExtraSelect As String = Nothing, _
                                            Optional sOtherFrom As String = Nothing, Optional sExtraWhere As String = Nothing, Optional sExtraUnion As String = Nothing, _
                                            Optional bDefaultOrderBy As Boolean = True, Optional sExtraOrderBy As String = Nothing) As String
        ' Builds a SELECT over the default table from its column flags and returns it as text. The
        ' text has a field list with aliases and default values, an ORDER BY from OrderBy and
        ' SortOrder, and the caller's extra FROM, WHERE and UNION parts. When a row-index column
        ' exists on SQL Server, the query is wrapped to add ROW_NUMBER. With EnablePaging it is
        ' wrapped again to keep one window of rows.
        Dim dataCol As DataColumn
        Dim dcRowIndex As CYNORIXDataColumn = Nothing
        Dim sRownumExpr As String = ""
        Dim TempTableName As String = ""
        Dim sColumx As String = ""
        Dim sSource As String = ""
        Dim sDefVal As String = ""
        Dim sFieldList As String = ""
        Dim sTableList As String = ""
        Dim sSpecialWhere As String = ""
        Dim sOrderByExpression As String = ""
        Dim uiSortOrder As UInteger
        Dim dctOrderBy As New SortedDictionary(Of UInteger, String)
        Try
            sColumnPrefix = If(sColumnPrefix, "").Trim
            sExtraSelect = If(sExtraSelect, "").Trim
            sOtherFrom = If(sOtherFrom, "").Trim
            sExtraWhere = If(sExtraWhere, "").Trim
            sExtraUnion = If(sExtraUnion, "").Trim
            sExtraOrderBy = If(sExtraOrderBy, "").Trim
            ' Without the default field list there must be extra select text; if there is none,
            ' the default list is used anyway, so the SELECT is never left without fields.
            If Not bDefaultSelect AndAlso String.IsNullOrEmpty(sExtraSelect) Then
                bDefaultSelect = True
            End If
            ' The default table appears only when no other FROM is given, aliased by the prefix
            ' without its dot: prefix t0. gives [Orders] AS t0. A caller that passes sOtherFrom
            ' must name the table there itself, as CreateParentJoinCommand does.
            If String.IsNullOrEmpty(sOtherFrom) Then
                sTableList = "[" + DefaultTable.TableName + "]" + IIf(String.IsNullOrEmpty(sColumnPrefix), "", " AS " & sColumnPrefix.TrimEnd("."c))
            End If
            ' The prefix is normalised to end in exactly one dot, so t0 and t0. both become t0.
            ' Prefixed names are then written unbracketed, as t0.Name.
            If Not String.IsNullOrEmpty(sColumnPrefix) Then
                sColumnPrefix = sColumnPrefix.TrimEnd("."c) & "."
            End If
            If bDefaultSelect OrElse bDefaultOrderBy Then
                For Each dataCol In DefaultTable.Columns
                    ' The row-index column is never read from the table. Only on SQL Server is it
                    ' remembered, which later adds ROW_NUMBER. On OLE DB dcRowIndex stays Nothing,
                    ' so neither the row-number wrap nor paging is applied.
                    If dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.RowIndexNumber) Then
                        If ConnectionIsSql() Then
                            dcRowIndex = CType(dataCol, CYNORIXDataColumn)
                        End If
                    ElseIf dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.Selectable) Then
                        sColumx = dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName)
                        sSource = If(String.IsNullOrEmpty(sColumnPrefix), "[" & sColumx & "]", sColumnPrefix & sColumx)
                        ' The column's Boolean indexer gives an expression for the current
                        ' provider. With no expression the alias becomes the bracketed column
                        ' name; with one, the alias stays the plain source name.
                        If String.IsNullOrEmpty(CType(dataCol, CYNORIXDataColumn)(ConnectionIsSql())) Then
                            sColumx = "[" & dataCol.ColumnName & "]"
                        End If
                        If bDefaultSelect Then
                            If Not String.IsNullOrEmpty(CType(dataCol, CYNORIXDataColumn)(ConnectionIsSql())) Then
                                ' The expression is formatted with {0} as the prefix and {1} as
                                ' the prefix, or the table name plus a dot when there is no
                                ' prefix. An expression {1}Qty * {1}Price in table Orders with no
                                ' prefix gives Orders.Qty * Orders.Price. For source name Total
                                ' and no default, that becomes (Orders.Qty * Orders.Price) AS
                                ' Total.
                                sSource = String.Format(CType(dataCol, CYNORIXDataColumn)(ConnectionIsSql()), sColumnPrefix, IIf(String.IsNullOrEmpty(sColumnPrefix), DefaultTable.TableName & ".", sColumnPrefix))
                                If dataCol.DefaultValue Is DBNull.Value Then
                                    sSource = "(" & sSource & ") AS " & sColumx
                                End If
                            ElseIf dataCol.DefaultValue Is DBNull.Value AndAlso dataCol.ColumnName <> dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) Then
                                sSource &= " AS " & sColumx
                            End If
                            ' Columns with a default got no alias above, so this wrap adds the
                            ' alias and replaces NULL in the source with the default. Booleans are
                            ' written as 0 or 1. Strings are quoted, and on SQL Server an empty
                            ' string also gives the default: default New for column Status gives
                            ' ISNULL(NULLIF([Status], ''), 'New') AS [Status]. Dates are quoted on
                            ' SQL Server and framed in hashes on OLE DB.
                            If dataCol.DefaultValue IsNot DBNull.Value Then
                                If dataCol.DataType.Name = GetType(Boolean).Name Then
                                    sDefVal = Convert.ToByte(dataCol.DefaultValue).ToString
                                Else
                                    sDefVal = dataCol.DefaultValue.ToString
                                End If
                                If dataCol.DataType.Name = GetType(String).Name Then
                                    sDefVal = "'" & sDefVal & "'"
                                    If ConnectionIsSql() Then
                                        sSource = "ISNULL(NULLIF(" & sSource & ", ''), " & sDefVal & ") AS " & sColumx
                                    Else
                                        sSource = "IIF(" & sSource & " IS NULL, " & sDefVal & ", " & sSource & ") AS " & sColumx
                                    End If
                                Else
                                    If dataCol.DataType.Name = GetType(DateTime).Name Then
                                        If ConnectionIsSql() Then
                                            sDefVal = "'" & sDefVal & "'"
                                        Else
                                            sDefVal = "#" & sDefVal & "#"
                                        End If
                                    End If
                                    If ConnectionIsSql() Then
                                        sSource = "ISNULL(" & sSource & ", " & sDefVal & ") AS " & sColumx
                                    Else
                                        sSource = "IIF(" & sSource & " IS NULL, " & sDefVal & ", " & sSource & ") AS " & sColumx
                                    End If
                                End If
                            End If
                            sFieldList += IIf(String.IsNullOrEmpty(sFieldList), "", ", ") + sSource
                        End If
                        ' Each ordered column contributes its alias (the text after AS) or else
                        ' its bare source, followed by the text of its OrderBy value. SortOrder
                        ' sets the position, with 0 counting as last, and columns with equal
                        ' numbers join in column order. Columns A with 2, B with 1 and C with 0
                        ' give B, then A, then C.
                        If bDefaultOrderBy AndAlso dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.OrderBy) <> CYNORIXDataRow.OrderByEnum.None Then
                            If sSource.Contains(" AS ") Then
                                sOrderByExpression = sSource.Substring(sSource.IndexOf(" AS ") + 4, sSource.Length - sSource.IndexOf(" AS ") - 4)
                            Else
                                sOrderByExpression = sSource
                            End If
                            sOrderByExpression &= " " & dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.OrderBy).ToString
                            uiSortOrder = dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SortOrder)
                            If uiSortOrder < 1 Then
                                uiSortOrder = UInteger.MaxValue
                            End If
                            If dctOrderBy.ContainsKey(uiSortOrder) Then
                                dctOrderBy(uiSortOrder) &= ", " & sOrderByExpression
                            Else
                                dctOrderBy.Add(uiSortOrder, sOrderByExpression)
                            End If
                        End If
                    End If
                Next
            End If
            ' SortedDictionary returns its keys in ascending order, so the parts join in SortOrder
            ' order.
            sOrderByExpression = ""
            For Each sOrderByKey As UInteger In dctOrderBy.Keys
                sOrderByExpression += IIf(String.IsNullOrEmpty(sOrderByExpression), "", ", ") + dctOrderBy(sOrderByKey)
            Next
            ' With no ordering at all, a row-index query still needs one, because ROW_NUMBER()
            ' OVER requires an ORDER BY. The first key column is used, or the first column when
            ' there is no key.
            If String.IsNullOrEmpty(sOrderByExpression & sExtraOrderBy) Then
                If dcRowIndex IsNot Nothing Then
                    If DefaultTable.PrimaryKey.Count > 0 Then
                        dataCol = CType(DefaultTable.PrimaryKey(0), CYNORIXDataColumn)
                    Else
                        dataCol = CType(DefaultTable.Columns(0), CYNORIXDataColumn)
                    End If
                    sSource = dataCol.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName)
                    sSource = If(String.IsNullOrEmpty(sColumnPrefix), "[" & sSource & "]", sColumnPrefix & sSource)
                    If String.IsNullOrEmpty(CType(dataCol, CYNORIXDataColumn)(ConnectionIsSql())) Then
                        sSource = "[" & dataCol.ColumnName & "]"
                    End If
                    sOrderByExpression = "ORDER BY " & sSource
                End If
            Else
                ' Extra ordering follows the column ordering with its leading commas and spaces
                ' removed. An ordering on [Name] plus extra text ", [Created]" gives ORDER BY, the
                ' [Name] part, a comma, and [Created].
                sOrderByExpression = "ORDER BY " + sOrderByExpression + _
                    IIf(String.IsNullOrEmpty(sOrderByExpression) OrElse String.IsNullOrEmpty(sExtraOrderBy), "", ", ") + If(sExtraOrderBy, "").TrimStart(","c).TrimStart(" "c)
            End If
            ' The SELECT is built only when there are fields. DISTINCT is added when the table has
            ' a key and a row index will be numbered. The extra select and other FROM parts are
            ' joined to the default parts with a comma only when both sides are present.
            If Not String.IsNullOrEmpty(sFieldList & sExtraSelect) Then
                sFieldList = "SELECT " + IIf(DefaultTable.PrimaryKey.Count > 0 AndAlso dcRowIndex IsNot Nothing, "DISTINCT ", "") + _
                              sFieldList + IIf(String.IsNullOrEmpty(sFieldList) Or String.IsNullOrEmpty(sExtraSelect), "", ", ") + _
                              If(sExtraSelect, "").TrimStart(","c).TrimStart(" "c)
                sFieldList += " FROM " + sTableList + IIf(String.IsNullOrEmpty(sTableList) Or String.IsNullOrEmpty(sOtherFrom), "", ", ") + If(sOtherFrom, "").TrimStart(","c).TrimStart(" "c)
                If Not String.IsNullOrEmpty(sExtraWhere) Then
                    ' The extra condition goes in parentheses, so an OR inside it stays grouped.
                    sFieldList += " WHERE " + IIf(String.IsNullOrEmpty(sExtraWhere), "", "(" & sExtraWhere & ")")
                End If
                If Not String.IsNullOrEmpty(sExtraUnion) Then
                    ' The UNION text is appended before any ORDER BY, so on the plain path the
                    ' ordering closes the whole union.
                    sFieldList &= " UNION " & sExtraUnion
                End If
                ' Without a row index the ORDER BY ends the text. With one, the ORDER BY moves
                ' into OVER() instead, because SQL Server refuses an ORDER BY in a derived table
                ' without TOP. The result looks like SELECT Rowtable.*, ROW_NUMBER() OVER (ORDER
                ' BY [Name]) AS RowIndexNumber FROM (SELECT ... FROM [Orders]) AS Rowtable.
                If dcRowIndex Is Nothing Then
                    If Not String.IsNullOrEmpty(sOrderByExpression) Then
                        sFieldList &= " " & sOrderByExpression
                    End If
                Else
                    sRownumExpr = ""
                    If ConnectionIsSql() Then
                        sRownumExpr &= "ROW_NUMBER() OVER (" & sOrderByExpression & ")"
                    Else
                        sRownumExpr &= "0"
                    End If
                    sRownumExpr &= " AS RowIndexNumber"
                    ' The derived table takes the prefix's name, t0 for prefix t0., or Rowtable
                    ' when there is no prefix.
                    TempTableName = IIf(String.IsNullOrEmpty(sColumnPrefix), "Rowtable", If(sColumnPrefix, "")).TrimEnd(".")
                    sFieldList = "SELECT " & TempTableName & ".*, " & sRownumExpr & " FROM (" & sFieldList & ") AS " & TempTableName
                    If EnablePaging Then
                        ' The window starts after the start index and ROW_NUMBER starts at 1, so
                        ' a start of 0 with 100 rows gives rows 1 to 100 and the next start, 100,
                        ' gives rows 101 to 200. ABS keeps the window running forward when
                        ' GetPrevDataPage has stored a negative page size.
                        sSpecialWhere = "RowIndexNumber BETWEEN (" & PAR_START_ROW_INDEX & " + 1) AND (" & PAR_START_ROW_INDEX & " + ABS(" & PAR_MAX_PAGING_ROWS & "))"
                        ' The filter needs its own outer SELECT, because SQL Server doesn't allow
                        ' a column alias such as RowIndexNumber in the WHERE of the SELECT that
                        ' defines it.
                        sFieldList = "SELECT * FROM (" & sFieldList & ") AS Temptable WHERE " & sSpecialWhere
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid skapa kommandosträng med speciella villkor. ", ex)
            Throw ex
        End Try
        Return sFieldList
    End Function

    ''' <summary>
    ''' Skapar standardkommando med ev. där-villkor
    ''' </summary>
    Protected Function CreateDefaultCommand(Optional sWhere As String = Nothing) As String
        ' The default select: every default field and ordering, with sWhere as the only condition.
        Return CreateSpecialCommand(True, Nothing, Nothing, Nothing, sWhere, Nothing, True, Nothing)
    End Function

    ''' <summary>
    ''' Formats a date as a literal for the current provider. Values outside the SQL Server range
    ''' are first clamped to its ends. A value with no time of day, detected by a zero fraction in
    ''' its OLE Automation number, is written as a short date; any other value gets full date and
    ''' time. SQL Server literals are quoted and OLE DB ones framed in hashes, both in the current
    ''' culture's formats.
    ''' </summary>
    Protected Function SqlDateTimeString(dtValue As DateTime) As String
        ' *The date range is 1753-01-01 through 9999-12-31. *The time range is 00:00:00 through 23:59:59.997.
        Dim sSqlDate As String = Nothing
        If dtValue < CYNORIXDataRow.SQL_MIN_DATE Then
            dtValue = CYNORIXDataRow.SQL_MIN_DATE
        ElseIf dtValue > CYNORIXDataRow.SQL_MAX_DATE Then
            dtValue = CYNORIXDataRow.SQL_MAX_DATE
        End If
        If (dtValue.ToOADate - Math.Truncate(dtValue.ToOADate) > 0) Then
            sSqlDate = dtValue.ToString()
        Else
            sSqlDate = dtValue.ToShortDateString
        End If
        If (ConnectionIsSql) Then
            sSqlDate = "'" + sSqlDate + "'"
        Else
            sSqlDate = "#" + sSqlDate + "#"
        End If
        Return sSqlDate
    End Function

    ''' <summary>
    ''' Builds the change filter: rows whose created or revision date is at or after the given date,
    ''' with NULL dates read as the SQL minimum date. With both columns and no prefix on SQL Server
    ''' the result is ((ISNULL([Created], M) &gt;= D OR ISNULL([Revised], M) &gt;= D)), M being the
    ''' minimum-date text and D the date. AND (extra) follows when an extra condition is given. With
    ''' neither column, only the parenthesised extra condition or an empty string comes back.
    ''' </summary>
    Protected Function CreateLatestWhereCommand(dcCreatedDate As CYNORIXDataColumn, dcRevisionDate As CYNORIXDataColumn, dtLatestDate As DateTime, _
                                      Optional sColumnPrefix As String = Nothing, Optional sExtraWhere As String = Nothing, Optional bLatestDateAsParameter As Boolean = False) As String
        Dim sLastWhere As String = ""
        Dim sLastDate As String = ""
        Dim sColunpSuff As String = ""
        If dcCreatedDate IsNot Nothing OrElse dcRevisionDate IsNot Nothing Then
            ' No prefix means bracketed source names such as [Created]. A prefix t1 gives
            ' t1.Created.
            If String.IsNullOrEmpty(sColumnPrefix) Then
                sColumnPrefix = "["
                sColunpSuff = "]"
            Else
                sColumnPrefix = sColumnPrefix.TrimEnd("."c) & "."
            End If
            ' As a parameter, the text holds @LatestDate, which AddExportCommand then binds.
            ' Otherwise the date is written in as a literal through SqlDateTimeString.
            If bLatestDateAsParameter Then
                sLastDate = PAR_LATEST_DATE
            Else
                sLastDate = SqlDateTimeString(dtLatestDate)
            End If
            If ConnectionIsSql() Then
                If dcCreatedDate IsNot Nothing Then
                    sLastWhere += "ISNULL(" + sColumnPrefix + dcCreatedDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + sColunpSuff + ", " + CYNORIXDataRow.SQL_MIN_DATE_STR + ") >= " + sLastDate
                    If dcRevisionDate IsNot Nothing Then
                        sLastWhere = "(" & sLastWhere & " OR "
                    End If
                End If
                If dcRevisionDate IsNot Nothing Then
                    sLastWhere += "ISNULL(" + sColumnPrefix + dcRevisionDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + sColunpSuff + ", " + CYNORIXDataRow.SQL_MIN_DATE_STR + ") >= " + sLastDate
                    ' Avslutar inom parantes, om första tillämpad
                    If dcCreatedDate IsNot Nothing Then
                        sLastWhere &= ")"
                    End If
                End If
            Else
                If dcCreatedDate IsNot Nothing Then
                    sLastWhere += "IIF(" + sColumnPrefix + dcCreatedDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + sColunpSuff + " IS NULL, " + CYNORIXDataRow.SQL_MIN_DATE_STR + ", " + sColumnPrefix + dcCreatedDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + sColunpSuff + ") >= " + sLastDate
                    If dcRevisionDate IsNot Nothing Then
                        sLastWhere = "(" & sLastWhere & " OR "
                    End If
                End If

                If dcRevisionDate IsNot Nothing Then
                    sLastWhere += "IIF(" + sColumnPrefix + dcRevisionDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + sColunpSuff + " IS NULL, " + CYNORIXDataRow.SQL_MIN_DATE_STR + ", " + sColumnPrefix + dcRevisionDate.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + sColunpSuff + ") >= " + sLastDate
                    ' Avslutar inom parantes, om första tillämpad
                    If dcCreatedDate IsNot Nothing Then
                        sLastWhere &= ")"
                    End If
                End If
            End If
            sLastWhere = IIf(String.IsNullOrEmpty(sLastWhere), "", "(" & sLastWhere & ")")
        End If
        sExtraWhere = If(sExtraWhere, "").Trim
        sLastWhere += IIf(String.IsNullOrEmpty(sExtraWhere), "", _
                          IIf(String.IsNullOrEmpty(sLastWhere), "", " AND ") + _
                          "(" + sExtraWhere + ")")
        Return sLastWhere
    End Function

    ''' <summary>
    ''' Emits LEFT OUTER JOINs for every child relation of the table and, recursively, of each
    ''' child. Each table is aliased as t plus its index in the data set. For Orders at index 0 with
    ''' child Lines at index 1 this gives LEFT OUTER JOIN [Lines] AS t1 ON t0.OrderId = t1.OrderId.
    ''' Columns pair by position, and a relation whose parent has more columns than the child gets
    ''' no ON part. A table outside a data set yields an empty string.
    ''' </summary>
    Private Function CreateChildJoinCommand(dtTable As DataTable) As String
        Dim sSql As String = ""
        Dim sAlia As String, sChildAlia As String
        Dim iParent As Integer
        Dim sWhere As String = ""
        Dim datarelation As DataRelation
        If dtTable IsNot Nothing AndAlso dtTable.DataSet IsNot Nothing AndAlso dtTable.ChildRelations.Count > 0 Then
            sAlia = "t" & CStr(dtTable.DataSet.Tables.IndexOf(dtTable))
            For Each datarelation In dtTable.ChildRelations
                If datarelation.ChildTable IsNot Nothing Then
                    sChildAlia = "t" & CStr(dtTable.DataSet.Tables.IndexOf(datarelation.ChildTable))
                    sSql &= " LEFT OUTER JOIN [" & datarelation.ChildTable.TableName & "] AS " & sChildAlia
                    sWhere = ""
                    If datarelation.ParentColumns IsNot Nothing AndAlso datarelation.ChildColumns IsNot Nothing AndAlso datarelation.ParentColumns.Count <= datarelation.ChildColumns.Count Then
                        For iParent = 0 To datarelation.ParentColumns.Count - 1
                            sWhere += IIf(String.IsNullOrEmpty(sWhere), "", " AND ") + sAlia + "." + datarelation.ParentColumns(iParent).ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + " = " + _
                                sChildAlia + "." + datarelation.ChildColumns(iParent).ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName)
                        Next
                    End If
                    sSql += IIf(String.IsNullOrEmpty(sWhere), "", " ON " & sWhere)
                    sSql &= CreateChildJoinCommand(datarelation.ChildTable)
                End If
            Next
        End If
        Return sSql
    End Function

    ''' <summary>
    ''' Starts from each table that has children but no parent, writes it as [Name] AS tN, and
    ''' appends its join chain. The texts for several such tables are concatenated in table order.
    ''' </summary>
    Protected Overridable Function CreateAllChildJoinCommand(dsDataSet As CYNORIXDataSet) As String
        Dim sSql As String = ""
        If dsDataSet IsNot Nothing AndAlso dsDataSet.Tables IsNot Nothing Then
            For Each dtTable As DataTable In dsDataSet.Tables
                If dtTable.ParentRelations.Count < 1 AndAlso dtTable.ChildRelations.Count > 0 Then
                    sSql &= "[" & dtTable.TableName & "] AS t" & CStr(dsDataSet.Tables.IndexOf(dtTable))
                    sSql &= CreateChildJoinCommand(dtTable)
                End If
            Next
        End If
        Return sSql
    End Function

    ''' <summary>
    ''' Walks from a table up through its parent relations. It extends sJoin, the FROM text, and
    ''' sPagingWhere, an extra condition; both are ByRef, so they accumulate across the recursion.
    ''' The first relation seeds an empty sJoin with the table itself as [Name] AS tN, matching the
    ''' prefix CreateAllExportCommand gives that table. Each parent either joins with its own change
    ''' filter or, when paged, limits the child through an EXISTS on its paging window.
    ''' </summary>
    Private Sub CreateParentJoinCommand(ByRef sJoin As String, ByRef sPagingWhere As String, arrExtraWhere As String(), dtLatestDate As DateTime, dtTable As DataTable, bLatestDateAsParameter As Boolean)
        Dim dcCreatedDate As CYNORIXDataColumn = CreatedDateColumn
        Dim dcRevisionDate As CYNORIXDataColumn = RevisionDateColumn
        Dim datarelation As DataRelation
        Dim dtsDataSet As CYNORIXDataSet
        Dim sAlia As String
        Dim sParentAlia As String = Nothing
        Dim sFirstFrom As String = Nothing
        Dim sSubSelect As String = Nothing
        Dim sParentWhere As String = Nothing
        Dim sLatestWhere As String = Nothing
        Dim sExtraWhere As String = Nothing
        Dim iParent As Integer
        If dtTable IsNot Nothing AndAlso dtTable.DataSet IsNot Nothing AndAlso dtTable.ParentRelations.Count > 0 Then
            dtsDataSet = CType(dtTable.DataSet, CYNORIXDataSet)
            sAlia = "t" & CStr(dtsDataSet.Tables.IndexOf(dtTable))
            sFirstFrom = "[" & dtTable.TableName & "] AS " & sAlia
            For Each datarelation In dtTable.ParentRelations
                If datarelation.ParentTable IsNot Nothing Then
                    sParentAlia = "t" & CStr(dtsDataSet.Tables.IndexOf(datarelation.ParentTable))
                    If String.IsNullOrEmpty(sJoin) Then
                        sJoin = sFirstFrom
                    End If
                    sSubSelect = Nothing
                    sParentWhere = Nothing
                    sExtraWhere = Nothing
                    ' Key columns pair by position. sSubSelect lists the parent's key columns, and
                    ' sParentWhere equates each child column with its parent column, as in
                    ' t1.OrderId = t0.OrderId. A relation whose child has more columns than the
                    ' parent leaves both Nothing.
                    If datarelation.ChildColumns IsNot Nothing AndAlso datarelation.ParentColumns IsNot Nothing AndAlso datarelation.ChildColumns.Count <= datarelation.ParentColumns.Count Then
                        For iParent = 0 To datarelation.ChildColumns.Count - 1
                            sSubSelect += IIf(String.IsNullOrEmpty(sSubSelect), "", ", ") + sParentAlia + "." + datarelation.ParentColumns(iParent).ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName)
                            sParentWhere += IIf(String.IsNullOrEmpty(sParentWhere), "", " AND ") + sAlia + "." + datarelation.ChildColumns(iParent).ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName) + " = " + _
                                sParentAlia + "." + datarelation.ParentColumns(iParent).ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName)
                        Next
                    End If
                    ' The extra condition for the parent sits at the parent's table index in
                    ' arrExtraWhere. {0} and {1} are both replaced by the parent alias plus a dot,
                    ' so {0}Active = 1 becomes t0.Active = 1 for parent t0.
                    If arrExtraWhere IsNot Nothing AndAlso arrExtraWhere.Length > dtsDataSet.Tables.IndexOf(datarelation.ParentTable) Then
                        sExtraWhere = String.Format((If(arrExtraWhere(dtsDataSet.Tables.IndexOf(datarelation.ParentTable)), "")).Trim, sParentAlia & ".", IIf(String.IsNullOrEmpty(sParentAlia), datarelation.ParentTable.TableName, sParentAlia) + ".")
                    End If
                    ' The change filter uses the parent's own created and revision columns, not
                    ' this adapter's, written with the parent's alias.
                    sLatestWhere = CreateLatestWhereCommand(GetCreatedDateColumn(datarelation.ParentTable), GetRevisionDateColumn(datarelation.ParentTable), dtLatestDate, sParentAlia, sExtraWhere, bLatestDateAsParameter)
                    ' The window form is used only on SQL Server, for a paged parent that has no
                    ' parent of its own, under a child that isn't paged itself. Rows of the
                    ' child-parent join are numbered by the parent key, and only those in the
                    ' current window are kept, so the child page follows the parent page. Every
                    ' other case becomes an INNER JOIN whose ON also carries the parent's change
                    ' filter, which drops child rows whose parent doesn't pass it.
                    If ConnectionIsSql() AndAlso dtsDataSet(datarelation.ParentTable).EnablePaging AndAlso datarelation.ParentTable.ParentRelations.Count < 1 AndAlso Not dtsDataSet(dtTable).EnablePaging Then
                        sPagingWhere += IIf(String.IsNullOrEmpty(sPagingWhere), "", " AND ") + " EXISTS (SELECT " + sSubSelect + " FROM (" + _
                            "SELECT " + sSubSelect + ", ROW_NUMBER() OVER (ORDER BY " + sSubSelect + ") AS RowIndexNumber" + _
                            " FROM " + sFirstFrom + " RIGHT OUTER JOIN [" + datarelation.ParentTable.TableName + "] AS " + sParentAlia + IIf(String.IsNullOrEmpty(sParentWhere), "", " ON ") + sParentWhere + IIf(String.IsNullOrEmpty(sLatestWhere), "", " WHERE ") + sLatestWhere + _
                            ") AS " + sParentAlia + " WHERE (" + CYNORIXDataRow.VAL_ROW_INDEX_NUMBER + " BETWEEN (" + PAR_START_ROW_INDEX + " + 1) AND (" + PAR_START_ROW_INDEX + " + ABS(" + PAR_MAX_PAGING_ROWS + ")))" + " AND " + sParentWhere + ")"
                    Else
                        sJoin += (" INNER JOIN [" & datarelation.ParentTable.TableName & "] AS " & sParentAlia) + IIf(String.IsNullOrEmpty(sParentWhere), "", " ON ") + sParentWhere + IIf(String.IsNullOrEmpty(sLatestWhere), "", " AND ") + sLatestWhere
                    End If
                    ' The recursion starts from the parent. sJoin is no longer empty by then, so
                    ' the parent's own FROM seed is not written again.
                    CreateParentJoinCommand(sJoin, sPagingWhere, arrExtraWhere, dtLatestDate, datarelation.ParentTable, bLatestDateAsParameter)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds an export select for this table. The change filter over its own date columns, ANDed
    ''' with the extra condition, becomes the WHERE of CreateSpecialCommand. Because sOtherFrom
    ''' replaces the default FROM, a join passed in must already contain this table under the
    ''' prefix's alias.
    ''' </summary>
    Protected Overridable Function CreateExportCommand(dtLatestDate As DateTime, Optional sColumnPrefix As String = Nothing, _
                        Optional sOtherFrom As String = Nothing, Optional sExtraWhere As String = Nothing, Optional bLatestDateAsParameter As Boolean = False) As String
        Dim dcCreatedDate As CYNORIXDataColumn = CreatedDateColumn
        Dim dcRevisionDate As CYNORIXDataColumn = RevisionDateColumn
        Dim sLatestWhere As String = ""
        sExtraWhere = If(sExtraWhere, "").Trim
        sLatestWhere = CreateLatestWhereCommand(dcCreatedDate, dcRevisionDate, dtLatestDate, sColumnPrefix, sExtraWhere, bLatestDateAsParameter)
        Return CreateSpecialCommand(True, sColumnPrefix, Nothing, sOtherFrom, sLatestWhere, Nothing, True, Nothing)
    End Function

    ''' <summary>
    ''' Builds one export text per data set table, in table order, so entry N belongs to Tables(N);
    ''' a table with no adapter gives Nothing. Each table is aliased tN, and its extra condition
    ''' comes from arrExtraWhere(N) with {0} and {1} set to tN. The text is built by that table's
    ''' own adapter, so its overrides apply.
    ''' </summary>
    Protected Overridable Function CreateAllExportCommand(dsDataSet As CYNORIXDataSet, dtLatestDate As DateTime, Optional arrExtraWhere As String() = Nothing, Optional bLatestDateAsParameter As Boolean = False) As String()
        Dim arrRetVal(-1) As String
        Dim dtTable As DataTable
        Dim sColumnPrefix As String
        Dim sOtherFrom As String = Nothing
        Dim sExtraWhere As String
        Dim sCommandText As String
        If dsDataSet IsNot Nothing AndAlso dsDataSet.Tables IsNot Nothing Then
            For Each dtTable In dsDataSet.Tables
                sCommandText = Nothing
                sColumnPrefix = "t" & dsDataSet.Tables.IndexOf(dtTable).ToString
                If dsDataSet(dtTable) IsNot Nothing Then
                    sExtraWhere = Nothing
                    If arrExtraWhere IsNot Nothing AndAlso arrExtraWhere.Length > dsDataSet.Tables.IndexOf(dtTable) Then
                        sExtraWhere = String.Format((If(arrExtraWhere(dsDataSet.Tables.IndexOf(dtTable)), "")).Trim, sColumnPrefix & ".", IIf(String.IsNullOrEmpty(sColumnPrefix), dtTable.TableName & ".", sColumnPrefix) + ".")
                    End If
                    ' For a child table, CreateParentJoinCommand writes the join chain into
                    ' sOtherFrom and appends any paging EXISTS to sExtraWhere through ByRef,
                    ' before both are passed on.
                    If dtTable.ParentRelations.Count > 0 AndAlso dtTable.DataSet IsNot Nothing Then
                        sOtherFrom = Nothing
                        CreateParentJoinCommand(sOtherFrom, sExtraWhere, arrExtraWhere, dtLatestDate, dtTable, bLatestDateAsParameter)
                        sCommandText = dsDataSet(dtTable).CreateExportCommand(dtLatestDate, sColumnPrefix, sOtherFrom, sExtraWhere, bLatestDateAsParameter)
                    Else
                        sCommandText = dsDataSet(dtTable).CreateExportCommand(dtLatestDate, sColumnPrefix, Nothing, sExtraWhere, bLatestDateAsParameter)
                    End If
                End If
                Array.Resize(arrRetVal, arrRetVal.Count + 1)
                arrRetVal(arrRetVal.Count - 1) = sCommandText
            Next
        End If
        Return arrRetVal
    End Function

    Protected Overridable Function AddExportCommand(dtLatestDate As DateTime, ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing, Optional bLatestDateAsParameter As Boolean = False) As Common.DbCommand
        Dim dbCommand As Common.DbCommand = AddCommand(sCommandText, colParameters)
        If dbCommand IsNot Nothing Then
            If bLatestDateAsParameter Then
                ' The date parameter is typed as a date and holds the date itself, without the
                ' quotes or hashes of a SqlDateTimeString literal.
                dbCommand.Parameters.Add(NewParameter(PAR_LATEST_DATE, GetType(DateTime)))
                dbCommand.Parameters(PAR_LATEST_DATE).Value = dtLatestDate
            End If
        End If
        Return dbCommand
    End Function

    ''' <summary>
    ''' Creates one command per text, each also appended to the select collection. The returned
    ''' array keeps the text order, so texts from CreateAllExportCommand stay aligned with the
    ''' tables. Every text must be non-null, since AddCommand calls Contains on it.
    ''' </summary>
    Protected Overridable Function AddAllExportCommand(dtLatestDate As DateTime, ByVal arrCommandText As String(), Optional colParameters As Common.DbParameterCollection = Nothing, Optional bLatestDateAsParameter As Boolean = False) As Common.DbCommand()
        Dim arrRetVal(-1) As Common.DbCommand
        Dim dbCommand As Common.DbCommand
        If arrCommandText IsNot Nothing Then
            For Each sCommandText As String In arrCommandText
                dbCommand = AddExportCommand(dtLatestDate, sCommandText, colParameters, bLatestDateAsParameter)
                Array.Resize(arrRetVal, arrRetVal.Count + 1)
                arrRetVal(arrRetVal.Count - 1) = dbCommand
            Next
        End If
        Return arrRetVal
    End Function

    ''' <summary>
    ''' Appends the default select, which lands in slot 0 when the collection is empty. It then
    ''' records the selectable finite-state and sequence columns; when several are flagged, the last
    ''' one wins. Those columns must be of the matching column classes for the casts to succeed.
    ''' Each further call appends another default select rather than replacing the first.
    ''' </summary>
    Protected Friend Overridable Sub InitCommandCollection()
        AddCommand(CreateDefaultCommand(Nothing))
        For Each col As Data.DataColumn In DefaultTable.Columns
            If col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.Selectable) Then
                If col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.FiniteState) Then
                    FiniteStateColumn = CType(col, CYNORIXFiniteStateColumn)
                End If
                If col.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SequenceEnabled) Then
                    SequenceColumn = CType(col, CYNORIXSequenceCounterColumn)
                End If
            End If
        Next
    End Sub
#End Region

#Region "Connection"
    ''' <summary>
    ''' Bygger anslutningssträng till databas.
    ''' </summary>
    ''' <param name="dbProvider">Provider: SQLClient, MicrosoftJet.OLEDB.4.0</param>
    ''' <param name="dbServer">Server: MyServer, C:\MyFolder\</param>
    ''' <param name="dbClient">Database: MyDatabase.mdb</param>
    ''' <param name="sUserID">UserID, default Admin.</param>
    ''' <param name="sPassword">Password, default enkel sträng.</param>
    Public Shared Function BuildConnectionString(ByVal dbProvider As String, ByVal dbServer As String, ByVal dbClient As String, _
                                                 Optional ByVal sUserID As String = Nothing, Optional ByVal sPassword As String = Nothing, Optional bSqlTrusted As Boolean = False, _
                                                 Optional ByVal iConnectionTimeout As Integer? = Nothing) As String
        ' An empty provider, or one containing SQL in any case, builds a SQL Server string; one
        ' containing JET builds an OLE DB string for a database file; anything else throws. Every
        ' failure is logged with provider, server, database and user, but not the password, and
        ' then rethrown. On SQL Server a missing user id forces a trusted connection, and a
        ' timeout is applied only when it is above zero.
        Dim conString As String = Nothing
        Try
            If String.IsNullOrEmpty(dbProvider) OrElse dbProvider.ToUpper.Contains("SQL") Then
                Dim sqlConString As New SqlClient.SqlConnectionStringBuilder
                sqlConString.DataSource = dbServer
                sqlConString.InitialCatalog = dbClient
                bSqlTrusted = bSqlTrusted OrElse String.IsNullOrEmpty(sUserID)
                If Not bSqlTrusted Then
                    sqlConString.UserID = sUserID
                    sqlConString.Password = sPassword
                End If
                sqlConString("Trusted_Connection") = IIf(bSqlTrusted, "yes", "no")
                If iConnectionTimeout IsNot Nothing AndAlso iConnectionTimeout > 0 Then
                    sqlConString.ConnectTimeout = iConnectionTimeout
                End If
                conString = sqlConString.ConnectionString
            ElseIf dbProvider.ToUpper.Contains("JET") Then
                Dim oleConString As New OleDb.OleDbConnectionStringBuilder
                ' The file path joins the folder, ending in exactly one backslash, with the
                ' database name, and adds .mdb when the name has no extension. A folder of
                ' C:\Data\ or C:\Data with name Shop gives C:\Data\Shop.mdb.
                oleConString.DataSource = (If(dbServer, "").TrimEnd("\"c) & "\" & dbClient) + _
                                          IIf(String.IsNullOrEmpty(System.IO.Path.GetExtension(dbClient)), ".mdb", "")
                oleConString.Provider = "Microsoft.ACE.OLEDB.12.0"
                oleConString.Add("Jet OLEDB:Database Locking Mode", 1)
                ' Without a user id, the OLE DB string logs in as Admin with no password.
                If String.IsNullOrEmpty(sUserID) Then
                    oleConString("User ID") = "Admin"
                Else
                    oleConString("User ID") = sUserID
                    oleConString("Password") = sPassword
                End If
                conString = oleConString.ConnectionString
            Else
                Throw New ApplicationException("Okänd provider.")
            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Fel vid skapande av anslutningssträng till databasen: Provider=" & dbProvider & " Server=" & dbServer & " Client=" & dbClient & " UserID=" & sUserID & ".", ex)
            Throw ex
        End Try
        Return conString
    End Function

    ''' <summary>
    ''' Removes a Provider key of SQLOLEDB or SQLNCLI, in any case, so an OLE DB style string for
    ''' SQL Server can feed SqlConnection, which rejects the Provider keyword. The builder's key
    ''' lookup ignores case. Other strings, and empty ones, come back unchanged; a stripped string
    ''' is written out again by the builder.
    ''' </summary>
    Private Function FixConnectionString(sConnectionString As String) As String
        Dim csb As New Data.Common.DbConnectionStringBuilder()
        If Not String.IsNullOrEmpty(sConnectionString) Then
            csb.ConnectionString = sConnectionString
            If csb.ContainsKey("PROVIDER") Then
                If csb("PROVIDER").ToString.ToUpper = "SQLOLEDB" OrElse csb("PROVIDER").ToString.ToUpper = "SQLNCLI" Then
                    csb.Remove("PROVIDER")
                    sConnectionString = csb.ConnectionString
                End If
            End If
        End If
        Return sConnectionString
    End Function

    ''' <summary>
    ''' Sätter ny anslutningssträng till databas.
    ''' </summary>
    ''' <param name="dbProvider">Provider: SQLClient, MicrosoftJet.OLEDB.4.0</param>
    ''' <param name="dbServer">Server: MyServer, C:\MyFolder\</param>
    ''' <param name="dbClient">Database: MyDatabase.mdb</param>
    ''' <param name="sUserID">UserID, default enkel sträng.</param>
    Public Sub SetConnectionString(ByVal dbProvider As String, ByVal dbServer As String, ByVal dbClient As String, _
                                   Optional ByVal sUserID As String = Nothing, Optional ByVal sPassword As String = Nothing, Optional iConnectionTimeout As Integer? = Nothing)
        ' Sets this adapter's own string. The trusted flag is passed as False, so a trusted
        ' connection is chosen only when no user id is given.
        ConnectionString = BuildConnectionString(dbProvider, dbServer, dbClient, sUserID, sPassword, False, iConnectionTimeout)
    End Sub

    ''' <summary>
    ''' Överstyr default anslutningssträng till databas.
    ''' </summary>
    ''' <param name="dbProvider">Provider: SQLClient, MicrosoftJet.OLEDB.4.0</param>
    ''' <param name="dbServer">Server: MyServer, C:\MyFolder\</param>
    ''' <param name="dbClient">Database: MyDatabase.mdb</param>
    ''' <param name="sUserID">UserID, default enkel sträng.</param>
    Public Sub SetDefaultConnectionString(ByVal dbProvider As String, ByVal dbServer As String, ByVal dbClient As String, _
                                   Optional ByVal sUserID As String = Nothing, Optional ByVal sPassword As String = Nothing, Optional iConnectionTimeout As Integer? = Nothing)
        ' Writes the shared default, which every adapter without its own string uses.
        DefaultConnectionString = BuildConnectionString(dbProvider, dbServer, dbClient, sUserID, sPassword, False, iConnectionTimeout)
    End Sub

    Private Sub InitConnection()
        ' A new connection object is made when none exists or when its string differs from
        ' ConnectionString, and its class follows the current string. The old object is dropped,
        ' not closed, and commands built on it keep it.
        If dbConnection Is Nothing OrElse (If(dbConnection.ConnectionString, "") <> (If(ConnectionString, ""))) Then
            If ConnectionIsSql() Then
                dbConnection = New SqlClient.SqlConnection
            Else
                dbConnection = New OleDb.OleDbConnection
            End If
            dbConnection.ConnectionString = ConnectionString
        ElseIf String.IsNullOrEmpty(dbConnection.ConnectionString) Then
            dbConnection.ConnectionString = ConnectionString
        End If
    End Sub

    Protected Friend Function ConnectionIsSql() As Boolean
        ' No string at all counts as SQL Server, so provider choices made before any string is set
        ' use SqlClient.
        If String.IsNullOrEmpty(ConnectionString) Then
            Return True
        Else
            ' Any string without ".JET." or ".ACE." counts as SQL Server. A
            ' "Provider=Microsoft.Jet.OLEDB.4.0" string, or the ACE one that BuildConnectionString
            ' writes, counts as OLE DB.
            Return ConnectionString.ToUpper.IndexOf(".JET.") < 0 AndAlso ConnectionString.ToUpper.IndexOf(".ACE.") < 0
        End If
    End Function

    Private Function DebugCommandString(dbCommand As Common.DbCommand) As String
        Dim sDbCommand As String = ""
        Dim sParameters As String = ""
        Try
            If dbCommand IsNot Nothing Then
                If dbCommand.Parameters IsNot Nothing Then
                    For Each dbParameter As Common.DbParameter In dbCommand.Parameters
                        sParameters += IIf(String.IsNullOrEmpty(sParameters), "", ",") + _
                            "{" + dbParameter.ParameterName + " = "
                        If dbParameter.Value Is Nothing Then
                            sParameters &= "NULL"
                        Else
                            Select Case dbParameter.DbType
                                Case DbType.AnsiString, DbType.AnsiStringFixedLength, DbType.String, DbType.StringFixedLength
                                    sParameters &= "'"
                            End Select
                            If dbParameter.ParameterName.ToLower = "@password" Then
                                sParameters &= New String("*"c, dbParameter.Value.ToString.Length)
                            Else
                                sParameters &= dbParameter.Value.ToString
                            End If
                            Select Case dbParameter.DbType
                                Case DbType.AnsiString, DbType.AnsiStringFixedLength, DbType.String, DbType.StringFixedLength
                                    sParameters &= "'"
                            End Select
                        End If
                        sParameters &= "}"
                    Next
                End If
                sDbCommand = dbCommand.CommandText & ", {" & sParameters & "}"
            End If
        Catch ex As Exception
        End Try
        Return sDbCommand
    End Function
#End Region

#Region "Fyllning av DataTable"
    ''' <summary>
    ''' Hämtar kolumnen som används som skapad datumtid
    ''' </summary>
    Private Shared Function GetCreatedDateColumn(dtTable As DataTable) As CYNORIXDataColumn
        ' Shared and table-based, so it serves the parent tables in the join builders as well as
        ' the default table.
        Dim dcRowValueCreatedDate As CYNORIXDataColumn = Nothing
        If dtTable IsNot Nothing Then
            ' The loop variable is typed CYNORIXDataColumn, so every column of the table must be one.
            ' The first flagged column wins.
            For Each dcRowValueCreatedDate In dtTable.Columns
                If dcRowValueCreatedDate.CreatedDate Then
                    Return dcRowValueCreatedDate
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Hämtar kolumnen som används som ändrad datumtid
    ''' </summary>
    Private Shared Function GetRevisionDateColumn(dtTable As DataTable) As CYNORIXDataColumn
        ' The same scan for the revision flag, with the same rule that every column must be an
        ' CYNORIXDataColumn; the first flagged column wins.
        Dim dcRowValueRevisionDate As CYNORIXDataColumn = Nothing
        If dtTable IsNot Nothing Then
            For Each dcRowValueRevisionDate In dtTable.Columns
                If dcRowValueRevisionDate.RevisionDate Then
                    Return dcRowValueRevisionDate
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The common path for every fill; a missing command means the default select. The command
    ''' becomes the adapter's SelectCommand, where GetDataPage later finds the paging parameters.
    ''' The command must already have a connection, since its timeout is compared with the
    ''' connection's. DbDataAdapter.Fill opens and closes a closed connection itself. Without a
    ''' table nothing is filled and 0 is returned.
    ''' </summary>
    Friend Function FillDataTable(dtTable As DataTable, dbCommand As Common.DbCommand, bCalcValueColumns As Boolean) As ULong
        Dim ulRowsFilled As ULong = 0
        Try
            If dbCommand Is Nothing Then dbCommand = DefaultCommand
            ' A CommandTimeout of 0, meaning no limit, is also lower than the connection timeout
            ' and so is raised to it.
            If dbCommand.CommandTimeout < dbCommand.Connection.ConnectionTimeout Then
                ' command timeout is raised to the connection timeout if it's too small
                dbCommand.CommandTimeout = dbCommand.Connection.ConnectionTimeout
            End If
            Adapter.SelectCommand = dbCommand
            If dtTable IsNot Nothing Then
                ' The table's DataSet must be an CYNORIXDataSet or Nothing, or the cast fails. A table
                ' outside a data set gets a new CYNORIXDataSet only for the auto-increment and
                ' calculation calls.
                Dim dsDataset As CYNORIXDataSet = CType(dtTable.DataSet, CYNORIXDataSet)
                If dsDataset Is Nothing Then
                    dsDataset = New CYNORIXDataSet()
                Else
                    ' The data set records this adapter under the table. SetAutoIncrement is
                    ' called with False before the load, and CalcValues runs over the loaded rows
                    ' after it.
                    dsDataset(dtTable) = Me
                End If
                dsDataset.SetAutoIncrement(dtTable, False)
                ulRowsFilled = CType(Adapter.Fill(dtTable), ULong)
                dsDataset.CalcValues(dtTable, bCalcValueColumns)
            End If
            ' Changing EnablePaging here affects only select text built later.
            If AutoEnablePaging AndAlso Not EnablePaging AndAlso dtTable IsNot Nothing AndAlso dtTable.Rows IsNot Nothing AndAlso dtTable.Rows.Count > MaxPagingRows Then
                EnablePaging = True
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid fyllning av tabell från databasen. " & DebugCommandString(dbCommand), ex)
            Throw ex
        End Try
        Return ulRowsFilled
    End Function

    ''' <summary>
    ''' When ClearBeforeFill is False, the table keeps its rows, and DbDataAdapter.Fill refreshes
    ''' fetched rows whose primary key is already present instead of adding them. The fill options
    ''' are stored so GetDataPage can reuse them.
    ''' </summary>
    Public Overridable Function Fill(dtTable As DataTable, Optional dbCommand As Common.DbCommand = Nothing, Optional bCalcValueColumns As Boolean = True, Optional bCommandFillAll As Boolean = False) As ULong
        If ClearBeforeFill Then
            dtTable.Clear()
            GC.Collect()
        End If
        CommandFillAll = bCommandFillAll
        CommandCalcValues = bCalcValueColumns
        Return FillDataTable(dtTable, dbCommand, bCalcValueColumns)
    End Function

    Public Overridable Function Fill(Optional dbCommand As Common.DbCommand = Nothing, Optional bCalcValueColumns As Boolean = True) As ULong
        ' Fills the default table, clearing it first when ClearBeforeFill is set.
        Return Fill(DefaultTable, dbCommand, bCalcValueColumns, False)
    End Function

    ''' <summary>
    ''' Fills every table through the shared manager on this adapter's connection, passing
    ''' colCommands through.
    ''' </summary>
    Public Overridable Function FillAll(dataSet As CYNORIXDataSet, Optional colCommands As Common.DbCommand() = Nothing, Optional bCalcValueColumns As Boolean = True) As ULong
        If ClearBeforeFill Then
            ' The data set clears its tables with its constraints held off, so a parent table
            ' with child rows can be cleared.
            dataSet.Clear()
            GC.Collect()
        End If
        Return CType(CYNORIXTableAdapterManager.Manager.FillAllDataTable(dataSet, Connection, colCommands, bCalcValueColumns), ULong)
    End Function

    ''' <summary>
    ''' Unlike Fill, never clears the table first, whatever ClearBeforeFill says, so fetched rows
    ''' are added to the current ones or merged with them.
    ''' </summary>
    Public Overridable Function GetData(dtTable As DataTable, Optional dbCommand As Common.DbCommand = Nothing, Optional bCalcValueColumns As Boolean = True) As DataTable
        CommandFillAll = False
        CommandCalcValues = bCalcValueColumns
        FillDataTable(dtTable, dbCommand, bCalcValueColumns)
        Return dtTable
    End Function

    Public Overridable Function GetData(Optional dbCommand As Common.DbCommand = Nothing, Optional bCalcValueColumns As Boolean = True) As DataTable
        CommandFillAll = False
        CommandCalcValues = bCalcValueColumns
        FillDataTable(DefaultTable, dbCommand, bCalcValueColumns)
        ' Returns the default table itself, so the caller and this adapter share one table object.
        Return DefaultTable
    End Function

    ''' <summary>
    ''' Moves the paging window of each table's last select and refills it. The page size is the
    ''' given one or, when 0, the size last used, made negative for a previous page. A start of 0
    ''' means advance by that signed size; any other start is used as is. With 100 rows per page,
    ''' starts run 0, then 100 for the next page, then back to 0 for a previous one: rows 1-100,
    ''' 101-200, then 1-100 again. Only the first table is visited unless the data set or the last
    ''' Fill asks to fill all.
    ''' </summary>
    Private Function GetDataPage(dsDataSet As CYNORIXDataSet, lStartRowIndex As ULong, iMaxPagingRows As UInt16, bPrevious As Boolean) As ULong
        Dim ulRowsFilled As ULong = 0
        If dsDataSet IsNot Nothing AndAlso dsDataSet.Tables IsNot Nothing Then
            For Each dtTable As DataTable In dsDataSet.Tables
                ' The data set supplies each table's adapter. That adapter's SelectCommand is the
                ' command of the table's last fill; when there is none yet, Fill falls back to the
                ' default select.
                Dim cynorixTableAdapter As CYNORIXTableAdapter = dsDataSet(dtTable)
                Dim dbAdapter As Common.DbDataAdapter = cynorixTableAdapter.Adapter
                If dbAdapter.SelectCommand IsNot Nothing AndAlso dbAdapter.SelectCommand.Parameters.Contains(PAR_START_ROW_INDEX) AndAlso dbAdapter.SelectCommand.Parameters.Contains(PAR_MAX_PAGING_ROWS) Then
                    Dim startrowindexparam As Common.DbParameter = dbAdapter.SelectCommand.Parameters(PAR_START_ROW_INDEX)
                    Dim maxpagingrowsparam As Common.DbParameter = dbAdapter.SelectCommand.Parameters(PAR_MAX_PAGING_ROWS)
                    ' A size worked out here is kept for the later tables of the loop.
                    If iMaxPagingRows = 0 Then
                        iMaxPagingRows = Math.Abs(maxpagingrowsparam.Value)
                    End If
                    maxpagingrowsparam.Value = iMaxPagingRows * IIf(bPrevious, -1, 1)
                    If lStartRowIndex = 0 Then
                        startrowindexparam.Value += maxpagingrowsparam.Value
                    Else
                        startrowindexparam.Value = lStartRowIndex
                    End If
                    ' Only paged tables add to the returned count. Tables without paging
                    ' parameters are refilled with their last command and are not counted.
                    ulRowsFilled += cynorixTableAdapter.Fill(dtTable, dbAdapter.SelectCommand, CommandCalcValues, CommandFillAll)
                Else
                    cynorixTableAdapter.Fill(dtTable, dbAdapter.SelectCommand, CommandCalcValues, CommandFillAll)
                End If
                ' The stop test comes after the first table, so that table is refilled even when
                ' the rest are skipped.
                If Not dsDataSet.AlwaysFillAll AndAlso Not CommandFillAll Then
                    Exit For
                End If
            Next
        End If
        Return ulRowsFilled
    End Function

    ''' <summary>
    ''' A start of 0, which is also the default, means advance by one page; a size of 0 keeps the
    ''' last size.
    ''' </summary>
    Public Function GetNextDataPage(dsDataSet As CYNORIXDataSet, Optional lStartRowIndex As ULong = Nothing, Optional iMaxPagingRows As UInt16 = Nothing) As ULong
        Return GetDataPage(dsDataSet, lStartRowIndex, iMaxPagingRows, False)
    End Function

    ''' <summary>
    ''' Negates the page size, so the start moves back one page. SQL text built here reads the size
    ''' through ABS, so the window keeps a positive length.
    ''' </summary>
    Public Function GetPrevDataPage(dsDataSet As CYNORIXDataSet, Optional lStartRowIndex As ULong = Nothing, Optional iMaxPagingRows As UInt16 = Nothing) As ULong
        Return GetDataPage(dsDataSet, lStartRowIndex, iMaxPagingRows, True)
    End Function

    ''' <summary>
    ''' Like FillAll, but never clears the data set first, and returns the data set.
    ''' </summary>
    Public Overridable Function GetAll(dataSet As CYNORIXDataSet, Optional colCommands As Common.DbCommand() = Nothing, Optional bCalcValueColumns As Boolean = True) As CYNORIXDataSet
        CYNORIXTableAdapterManager.Manager.FillAllDataTable(dataSet, Connection, colCommands, bCalcValueColumns)
        Return dataSet
    End Function

    ''' <summary>
    ''' Without a command, the change filter uses LatestDate as a literal; the command is added to
    ''' the select collection and placed in export slot 0. LatestDate is set to now before the fill,
    ''' so a row changed while the fill runs is caught again by the next call. A data set of several
    ''' tables that always fills all goes through the manager with the whole export collection and
    ''' Nothing as connection. Otherwise only the first table is filled.
    ''' </summary>
    Public Overridable Function FillExportData(ByRef LatestDate As DateTime, dataSet As CYNORIXDataSet, Optional dbCommand As Common.DbCommand = Nothing, Optional bCalcValueColumns As Boolean = True) As CYNORIXDataSet
        If dbCommand Is Nothing Then
            dbCommand = AddExportCommand(LatestDate, CreateExportCommand(LatestDate,,,, False), Nothing, False)
        End If
        ExportCommand = dbCommand
        LatestDate = Date.Now ' Fyller med alla rader, sätter senaste tiden till NU
        If dataSet.Tables.Count > 1 AndAlso dataSet.AlwaysFillAll Then
            CYNORIXTableAdapterManager.Manager.FillAllDataTable(dataSet, Nothing, ExportCollection, bCalcValueColumns)
        Else
            Fill(dataSet.Tables(0), ExportCommand, bCalcValueColumns, False)
        End If
        Return dataSet
    End Function

    ''' <summary>
    ''' Hämtar export-data från senaste tidpunkten och framåt. Sätter sedan aktuell tidpunkt.
    ''' </summary>
    Public Overridable Function GetExportData(ByRef LatestDate As DateTime) As CYNORIXDataSet
        ' A fresh data set of the type named after this adapter, with this adapter in its first
        ' adapter slot.
        Dim dsDataSet As CYNORIXDataSet = CreateDatasetInstance(Me)
        Return FillExportData(LatestDate, dsDataSet, Nothing, True)
    End Function

    ''' <summary>
    ''' Builds one export command per table from LatestDate unless commands are given, and stores
    ''' them as the export collection. Each call that builds commands also appends them to the
    ''' select collection. LatestDate moves to now before the fill, as in FillExportData.
    ''' </summary>
    Public Overridable Function FillAllExportData(ByRef LatestDate As DateTime, dataSet As CYNORIXDataSet, Optional colCommands As Common.DbCommand() = Nothing, Optional bCalcValueColumns As Boolean = True) As CYNORIXDataSet
        If colCommands Is Nothing Then
            colCommands = AddAllExportCommand(LatestDate, CreateAllExportCommand(dataSet, LatestDate,, False), Nothing, False)
        End If
        ExportCollection = colCommands
        LatestDate = Date.Now ' Fyller med alla rader, sätter senaste tiden till NU
        CYNORIXTableAdapterManager.Manager.FillAllDataTable(dataSet, Nothing, colCommands, bCalcValueColumns)
        Return dataSet
    End Function

    ''' <summary>
    ''' Hämtar export-data från senaste tidpunkten och framåt. Sätter sedan aktuell tidpunkt.
    ''' </summary>
    Public Overridable Function GetAllExportData(ByRef LatestDate As DateTime) As CYNORIXDataSet
        Dim dsDataSet As CYNORIXDataSet = CreateDatasetInstance(Me)
        Return FillAllExportData(LatestDate, dsDataSet, Nothing, True)
    End Function

    ''' <summary>
    ''' Fills a new untyped table through Fill, with no calculated values. Fill records its options,
    ''' and the adapter's SelectCommand stays this command until the next fill.
    ''' </summary>
    Public Function ExecuteCommand(dbCommand As Common.DbCommand) As DataTable
        Dim dtTable As New DataTable
        Try
            Fill(dtTable, dbCommand, False, False)
        Catch ex As Exception
            _logger.ErrorException("Fel vid hämtning till otypad tabell från databasen. " & DebugCommandString(dbCommand), ex)
            Throw ex
        End Try
        Return dtTable
    End Function

    ''' <summary>
    ''' Opens the command's own connection. Opening an already open connection throws, so each
    ''' caller closes it in a Finally after use.
    ''' </summary>
    Private Sub OpenConnection(dbCommand As Common.DbCommand)
        If dbCommand.CommandTimeout < dbCommand.Connection.ConnectionTimeout Then
            ' command timeout is raised to the connection timeout if it's too small
            dbCommand.CommandTimeout = dbCommand.Connection.ConnectionTimeout
        End If
        dbCommand.Connection.Open()
    End Sub

    Public Function ExecuteCommand(ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing) As DataTable
        Return ExecuteCommand(CreateCommand(sCommandText, colParameters))
    End Function

    ''' <summary>
    ''' The connection is opened and closed around the single call, even when the call fails. The
    ''' result is the provider's count of affected rows.
    ''' </summary>
    Public Function ExecuteNonQuery(dbCommand As Common.DbCommand) As Integer
        Dim iRetVal As Integer = 0
        Try
            OpenConnection(dbCommand)
            Try
                iRetVal = dbCommand.ExecuteNonQuery()
            Finally
                dbCommand.Connection.Close()
            End Try
        Catch ex As Exception
            _logger.ErrorException("Fel vid exekvering av uttryck i databasen. " & DebugCommandString(dbCommand), ex)
            Throw ex
        End Try
        Return iRetVal
    End Function

    Public Function ExecuteNonQuery(ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing) As Integer
        Return ExecuteNonQuery(CreateCommand(sCommandText, colParameters))
    End Function

    Public Function ExecuteScalar(dbCommand As Common.DbCommand, Optional oDefaultValue As Object = Nothing) As Object
        Dim oRetVal As Object = Nothing
        Try
            OpenConnection(dbCommand)
            Try
                oRetVal = dbCommand.ExecuteScalar()
            Finally
                dbCommand.Connection.Close()
            End Try
        Catch ex As Exception
            _logger.ErrorException("Fel vid hämtning av enstaka värde från databasen. " & DebugCommandString(dbCommand), ex)
            Throw ex
        End Try
        ' A DBNull result gives oDefaultValue. A query with no rows makes ExecuteScalar return
        ' Nothing, which IsDBNull doesn't match, so Nothing comes back then rather than the
        ' default.
        Return IIf(IsDBNull(oRetVal), oDefaultValue, oRetVal)
    End Function

    Public Overridable Function ExecuteScalar(ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing, Optional oDefaultValue As Object = Nothing) As Object
        Return ExecuteScalar(CreateCommand(sCommandText, colParameters), oDefaultValue)
    End Function

    ''' <summary>
    ''' Counts the rows a select would return by wrapping it: SELECT * FROM [Orders] becomes SELECT
    ''' COUNT(*) FROM (SELECT * FROM [Orders]) AS CountTable. A text that already contains COUNT(
    ''' runs unchanged, and an empty text is first replaced by the table name. DBNull and Nothing
    ''' both end as 0.
    ''' </summary>
    Public Overridable Function ExecuteCount(Optional dbCommand As Common.DbCommand = Nothing) As Long
        If dbCommand Is Nothing Then dbCommand = DefaultCommand
        ' The command's own text is put back after counting, even a failed one, so the default
        ' select still selects.
        Dim sCommandText As String = dbCommand.CommandText
        If String.IsNullOrEmpty(dbCommand.CommandText) Then
            dbCommand.CommandText = DefaultTable.TableName
        End If
        If Not dbCommand.CommandText.ToUpper.Contains("COUNT(") Then
            dbCommand.CommandText = "SELECT COUNT(*) FROM (" & dbCommand.CommandText & ") AS CountTable"
        End If
        Try
            ExecuteCount = CType(ExecuteScalar(dbCommand, 0), Long)
        Finally
            dbCommand.CommandText = sCommandText
        End Try
    End Function

    Public Overridable Function ExecuteCount(ByVal sCommandText As String, Optional colParameters As Common.DbParameterCollection = Nothing) As Long
        Return ExecuteCount(CreateCommand(sCommandText, colParameters))
    End Function
#End Region

#Region "Update av databas"
    ''' <summary>
    ''' Gives new rows their sequence numbers before they are sent. A row qualifies when it is Added
    ''' and has a negative value in the sequence column; other rows keep their values. A negative
    ''' count means the qualifying rows are counted here. One GetNextSequenceCounter request covers
    ''' all of them, and rows then take consecutive values stepping by iIncrement: three rows from
    ''' 500 with step 1 get 500, 501 and 502.
    ''' </summary>
    Private Sub UpdateSequence(dataRows As DataRow(), Optional lAddedRows As Long = -1)
        Dim row As DataRow
        Dim lSeq As Long
        Dim iIncrement As Integer
        Try
            If SequenceColumn Is Nothing Then
                Exit Sub
            End If
            If dataRows Is Nothing OrElse dataRows.Length < 1 Then
                Exit Sub
            End If
            If lAddedRows < 0 Then
                lAddedRows = 0
                For Each row In dataRows
                    If row.RowState = DataRowState.Added AndAlso CType(row(SequenceColumn.ColumnName), Long) < 0 Then
                        lAddedRows += 1
                    End If
                Next
            End If
            If lAddedRows > 0 Then
                lSeq = CYNORIXSequenceCounter.GetNextSequenceCounter(Me, SequenceColumn, CType(lAddedRows, Integer), iIncrement, SequenceColumn.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SequenceGetMax))
                For Each row In dataRows
                    If row.RowState = DataRowState.Added And row(SequenceColumn.ColumnName) < 0 Then
                        ' When the table refuses a value, for example through a unique constraint,
                        ' the counter is asked again with its last argument True and the row takes
                        ' the new value. The rows after it continue from there.
                        Try
                            row(SequenceColumn.ColumnName) = lSeq
                        Catch ex As Exception
                            lSeq = CYNORIXSequenceCounter.GetNextSequenceCounter(Me, SequenceColumn, CType(lAddedRows, Integer), iIncrement, True)
                            row(SequenceColumn.ColumnName) = lSeq
                        End Try
                        lSeq += iIncrement
                        lAddedRows -= 1
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid uppdatera sekvensräknare på alla nya rader. ", ex)
            Throw ex
        End Try
    End Sub

    Protected Friend Function AdapterUpdate(drRow As DataRow) As Integer
        ' Overloads are picked by the static type, so an CYNORIXDataRow passed as a DataRow lands here
        ' and its dates are not stamped. Update(DataRow) and Update(DataRow()) hand CYNORIXDataRow
        ' rows to the stamping overloads.
        Return Adapter.Update(New DataRow() {drRow})
    End Function

    ''' <summary>
    ''' Whether dates are stamped depends on the default table's date columns, not on the row's own
    ''' table.
    ''' </summary>
    Protected Friend Function AdapterUpdate(drRow As CYNORIXDataRow) As Integer
        If drRow IsNot Nothing Then
            If CreatedDateColumn IsNot Nothing OrElse RevisionDateColumn IsNot Nothing Then
                drRow.UpdateDateTime(CYNORIXDataRow.SQL_MIN_DATE) ' Uppdaterar skapad och ändrad kolumnerna
            End If
        End If
        Return Adapter.Update(New DataRow() {drRow})
    End Function

    ''' <summary>
    ''' Sends the rows as they are, without date stamping.
    ''' </summary>
    Protected Friend Function AdapterUpdate(dataRows As DataRow()) As Integer
        Return Adapter.Update(dataRows)
    End Function

    Protected Friend Function AdapterUpdate(dataRows As CYNORIXDataRow()) As Integer
        If dataRows IsNot Nothing Then
            If CreatedDateColumn IsNot Nothing OrElse RevisionDateColumn IsNot Nothing Then
                For Each drRow As CYNORIXDataRow In dataRows
                    drRow.UpdateDateTime(CYNORIXDataRow.SQL_MIN_DATE) ' Uppdaterar skapad och ändrad kolumnerna
                Next
            End If
        End If
        Return Adapter.Update(dataRows)
    End Function

    Protected Friend Function AdapterUpdate(dataTable As DataTable) As Integer
        Dim aUpdRows As DataRow()
        If dataTable IsNot Nothing Then
            If CreatedDateColumn IsNot Nothing OrElse RevisionDateColumn IsNot Nothing Then
                ' Only added and modified rows are stamped, not deleted ones. Every selected row
                ' must be an CYNORIXDataRow, since the loop variable casts it.
                aUpdRows = dataTable.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent Or DataViewRowState.ModifiedOriginal)
                If aUpdRows IsNot Nothing Then
                    For Each drRow As CYNORIXDataRow In aUpdRows
                        drRow.UpdateDateTime(CYNORIXDataRow.SQL_MIN_DATE) ' Uppdaterar skapad och ändrad kolumnerna
                    Next
                End If
            End If
        End If
        ' The data adapter sends each changed row through the DELETE, INSERT or UPDATE text
        ' InitAdapter built, chosen by row state.
        Return Adapter.Update(dataTable)
    End Function

    ''' <summary>
    ''' Uppdaterar tabell i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function Update(dataTable As DataTable) As Integer
        Dim arrNewRows As DataRow()
        Dim iResp As Integer = 0
        Try
            If dataTable IsNot Nothing Then
                ' Added rows with a negative placeholder are numbered first, sorted by placeholder
                ' descending, so -1, -2 and -3 with numbers from 500 get 500, 501 and 502 in that
                ' order. The count is passed on, so UpdateSequence doesn't count again.
                If SequenceColumn IsNot Nothing AndAlso dataTable IsNot Nothing AndAlso dataTable.Rows IsNot Nothing AndAlso dataTable.Rows.Count >= 1 Then
                    arrNewRows = dataTable.Select(SequenceColumn.ColumnName & " < 0", SequenceColumn.ColumnName & " DESC", DataViewRowState.Added)
                    UpdateSequence(arrNewRows, arrNewRows.Length)
                End If
                iResp = AdapterUpdate(dataTable)
            End If
        Catch ex As Exception
            ' The log shows the update command's text whichever of the three commands failed.
            _logger.ErrorException("Fel vid uppdatering av tabell i databasen. " & DebugCommandString(Adapter.UpdateCommand), ex)
            Throw ex
        End Try
        Return iResp
    End Function

    ''' <summary>
    '''  Uppdaterar tabell i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function Update() As Integer
        Return Update(DefaultTable)
    End Function

    ''' <summary>
    ''' Uppdaterar datasettets tabeller i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function Update(dataSet As CYNORIXDataSet) As Integer
        ' Updates only the table the data set exposes as Table; UpdateAll covers all of the data
        ' set's tables.
        Return Update(dataSet.Table)
    End Function

    ''' <summary>
    ''' Uppdaterar rad i tabell i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function Update(dataRow As DataRow) As Integer
        Dim iResp As Integer = 0
        Try
            If dataRow IsNot Nothing Then
                ' A single row is numbered on its own: UpdateSequence counts it when it is Added
                ' with a negative placeholder.
                UpdateSequence(New DataRow() {dataRow}, -1)
                iResp = If(TypeOf dataRow Is CYNORIXDataRow, AdapterUpdate(CType(dataRow, CYNORIXDataRow)), AdapterUpdate(dataRow))
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid uppdatering av tabell i databasen. " & DebugCommandString(Adapter.UpdateCommand), ex)
            Throw ex
        End Try
        Return iResp
    End Function

    ''' <summary>
    '''  Uppdaterar rader i tabell i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function Update(dataRows As DataRow()) As Integer
        Dim iResp As Integer = 0
        Try
            If dataRows IsNot Nothing AndAlso dataRows.Count > 0 Then
                UpdateSequence(dataRows, -1)
                ' Dates are stamped only when every row is an CYNORIXDataRow; a mixed array goes
                ' to the unstamped overload.
                iResp = If(dataRows.All(Function(r) TypeOf r Is CYNORIXDataRow), AdapterUpdate(dataRows.Cast(Of CYNORIXDataRow).ToArray()), AdapterUpdate(dataRows))
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid uppdatering av tabell i databasen. " & DebugCommandString(Adapter.UpdateCommand), ex)
            Throw ex
        End Try
        Return iResp
    End Function

    ''' <summary>
    ''' Uppdaterar rad i tabell i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function Update(dataTable As DataTable, dataRow As CYNORIXDataRow) As Integer
        Dim iResp As Integer = 0
        Dim drRow As CYNORIXDataRow = Nothing
        Try
            If dataRow IsNot Nothing Then
                ' Merges the row into its own table and then writes the whole table, so any other
                ' pending change there is written too. Rows.Find needs a primary key on the table,
                ' and an empty table skips the lookup. A row with the same key takes the given
                ' row's values through CopyFromRow. Otherwise the row is added, which requires
                ' that it is not in the table yet.
                If dataRow.Table IsNot Nothing AndAlso dataRow.Table.Rows IsNot Nothing AndAlso dataRow.Table.Rows.Count > 0 Then ' Inte {}
                    drRow = CType(dataRow.Table.Rows.Find(dataRow.PrimaryKeyValues), CYNORIXDataRow)
                End If
                If drRow Is Nothing Then
                    dataRow.Table.Rows.Add(dataRow)
                Else
                    drRow.CopyFromRow(dataRow, False)
                End If
                iResp = Update(dataRow.Table)
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid uppdatering av tabell i databasen. " & DebugCommandString(Adapter.UpdateCommand), ex)
            Throw ex
        End Try
        Return iResp
    End Function

    Public Overridable Function UpdateFromRow(dataRow As CYNORIXDataRow) As Integer
        Dim iResp As Integer = 0
        Try
            If dataRow IsNot Nothing Then
                ' A row outside any table is written alone; a row in a table goes through the
                ' merge path, which writes the whole table.
                If dataRow.Table Is Nothing Then
                    iResp = Update(CType(dataRow, DataRow))
                Else
                    iResp = Update(dataRow.Table, dataRow)
                End If
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid uppdatering av tabell med rad i databasen. " & DebugCommandString(Adapter.UpdateCommand), ex)
            Throw ex
        End Try
        Return iResp
    End Function

    ''' <summary>
    ''' Uppdaterar alla tabeller i datasettet i databasen m.h.a. kommandon definierade för borttag, tillägg och uppdatera rader.
    ''' </summary>
    ''' <returns>Returnerar antal påverkade rader.</returns>
    Public Overridable Function UpdateAll(dataSet As CYNORIXDataSet) As Integer
        ' Delegates to the shared manager with this adapter's connection for every table of the
        ' data set.
        Return CYNORIXTableAdapterManager.Manager.UpdateAll(dataSet, Connection)
    End Function
#End Region
End Class
