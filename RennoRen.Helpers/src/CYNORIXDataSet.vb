Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports NLog

#Region "Dataset"

''' <summary>
''' CYNORIX Dataset.
''' </summary>
Public Class CYNORIXDataSet
    Inherits DataSet

#Region "Konstanter och enumerationer"

    ''' <summary>
    ''' Loggare.
    ''' </summary>
    Private _logger As Logger = LogManager.GetCurrentClassLogger()

#End Region

#Region "Egenskaper"

    ''' <summary>
    ''' Tabelladaptrar per tabellindex.
    ''' </summary>
    <Browsable(False)>
    Protected Friend TableAdapters As New Dictionary(Of Integer, CYNORIXTableAdapter)

    ''' <summary>
    ''' Tabellens namn.
    ''' </summary>
    Public Overridable Property TableName As String

    ''' <summary>
    ''' Flagga som avgör om ReadXml körs reversibelt (ej sparade ändringar raderas vid läs från xml).
    ''' </summary>
    Public Property FillReversible As Boolean = False

    ''' <summary>
    ''' Sätt denna till true för att alltid läsa fullständigt dataset vid makrofyllningar, för att bibehålla
    ''' json-schema som matchas mot måltabellen i consumer.
    ''' </summary>
    Public Property AlwaysFillAll As Boolean = True

    ''' <summary>
    ''' Datatabell.
    ''' </summary>
    Public ReadOnly Property Table As DataTable
        Get
            ' Depends on TableName matching a table in Tables; if no table has that name, the
            ' result is Nothing.
            Return Me.Tables(Me.TableName)
        End Get
    End Property

    Public Shadows Property DataSetName As String
        Get
            Return MyBase.DataSetName
        End Get
        Set(value As String)
            MyBase.DataSetName = value
            ' Keeps Namespace derived from the name, ending in the name plus ".xsd". Because this
            ' is Shadows, the derivation only happens through an CYNORIXDataSet reference; setting
            ' DataSetName through a plain DataSet reference leaves Namespace unchanged.
            Me.Namespace = "http://tempuri.org/" & value & ".xsd"
        End Set
    End Property

    ''' <summary>
    ''' Hämta/ställ in tabelladapter för en specifik datatabell.
    ''' </summary>
    <Browsable(False)> _
    Public Property TableAdapter(Optional ByVal dtDataTable As DataTable = Nothing) As CYNORIXTableAdapter
        Get
            Dim TableAdapterRet As CYNORIXTableAdapter = Nothing
            Try
                If dtDataTable Is Nothing Then
                    dtDataTable = Me.Table
                End If
                ' Adapters are keyed by the table's position in Tables, not by name. Removing or
                ' reordering tables shifts positions, so stored adapters then belong to other
                ' tables. If the lookup fails for any reason, the error is discarded and Nothing
                ' is returned.
                TableAdapterRet = Me.TableAdapters(Me.Tables.IndexOf(dtDataTable))
            Catch ex As Exception
            End Try
            Return TableAdapterRet
        End Get
        Set(ByVal value As CYNORIXTableAdapter)
            Try
                If dtDataTable Is Nothing Then
                    dtDataTable = Me.Table
                End If
                Dim index As Integer = Me.Tables.IndexOf(dtDataTable)
                ' Replaces an adapter already stored for this position, where Add would throw on
                ' the duplicate key. Errors are discarded, so a failed assignment is silent.
                If Me.TableAdapters.ContainsKey(index) Then
                    Me.TableAdapters(index) = value
                Else
                    Me.TableAdapters.Add(index, value)
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hämta/ställ in tabelladapter för en specifik datatabell, som TableAdapter(dtDataTable).
    ''' </summary>
    <Browsable(False)> _
    Default Public Property Item(ByVal dtDataTable As DataTable) As CYNORIXTableAdapter
        Get
            Return Me.TableAdapter(dtDataTable)
        End Get
        Set(ByVal value As CYNORIXTableAdapter)
            Me.TableAdapter(dtDataTable) = value
        End Set
    End Property

    ''' <summary>
    ''' Hur schemat sätts.
    ''' </summary>
    Public Overrides Property SchemaSerializationMode As SchemaSerializationMode = SchemaSerializationMode.IncludeSchema

    ''' <summary>
    ''' Defaultvyinställningar.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property DefaultDataViewSettings As DataViewSettingCollection
        Get
            Return Me.DefaultViewManager.DataViewSettings
        End Get
    End Property

#End Region

#Region "Metoder"

#Region "Konstruktorer"

    ''' <summary>
    ''' Ny instans.
    ''' </summary>
    Public Sub New()

        Me.BeginInit()
        Me.InitClass()
        ' Handlers are attached after InitClass, so tables added during initialization do not
        ' reach SchemaChanged.
        Dim schemaChangedDelegate As System.ComponentModel.CollectionChangeEventHandler = New System.ComponentModel.CollectionChangeEventHandler(AddressOf Me.SchemaChanged)
        AddHandler Me.Tables.CollectionChanged, schemaChangedDelegate
        AddHandler Me.Relations.CollectionChanged, schemaChangedDelegate
        Me.EndInit()

    End Sub

    ''' <summary>
    ''' Ny instans med initieringsdata.
    ''' </summary>
    ''' <param name="info">Serialiseringsinfo.</param>
    ''' <param name="context">Serialiseringskontext.</param>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Passing False keeps the base from building the schema, because the steps below build it
        ' instead.
        MyBase.New(info, context, False)

        ' For binary serialization the base has already restored schema and data. Only the event
        ' handlers still have to be attached.
        If Me.IsBinarySerialized(info, context) = True Then
            Dim schemaChangedDelegate As System.ComponentModel.CollectionChangeEventHandler = New System.ComponentModel.CollectionChangeEventHandler(AddressOf Me.SchemaChanged)
            AddHandler Me.Tables.CollectionChanged, schemaChangedDelegate
            AddHandler Me.Relations.CollectionChanged, schemaChangedDelegate
            Return
        End If
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)), String)
        If Me.DetermineSchemaSerializationMode(info, context) = SchemaSerializationMode.IncludeSchema Then
            Dim ds As DataSet = New DataSet()
            Dim schemaReader As New XmlTextReader(New StringReader(strSchema))
            ' With no resolver, external references in the schema text are not fetched.
            schemaReader.XmlResolver = Nothing
            ds.ReadXmlSchema(schemaReader)
            ' Only the table named TableName is taken over directly, as a copy of its schema
            ' because the table itself belongs to ds. The Merge below adds its rows and any
            ' remaining tables and columns.
            If ds.Tables(Me.TableName) IsNot Nothing Then
                Me.Tables.Add(ds.Tables(Me.TableName).Clone())
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints

            Me.Merge(ds, False, MissingSchemaAction.Add)
        Else
            Dim schemaReader As New XmlTextReader(New StringReader(strSchema))
            schemaReader.XmlResolver = Nothing
            Me.ReadXmlSchema(schemaReader)
        End If
        ' Data is read only after the schema is in place, so rows have columns to land in.
        Me.GetSerializationData(info, context)
        Dim schemaChangedDelegate2 As System.ComponentModel.CollectionChangeEventHandler = New System.ComponentModel.CollectionChangeEventHandler(AddressOf Me.SchemaChanged)
        AddHandler Me.Tables.CollectionChanged, schemaChangedDelegate2
        AddHandler Me.Relations.CollectionChanged, schemaChangedDelegate2

    End Sub

    ''' <summary>
    ''' Initiera.
    ''' </summary>
    Protected Overrides Sub InitializeDerivedDataSet()

        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()

    End Sub

    ''' <summary>
    ''' Skapa ny instans av dataset.
    ''' </summary>
    ''' <returns>Dataset</returns>
    Protected Friend Overridable Function CreateInstance() As DataSet
        Dim assm As [Assembly] = [Assembly].GetAssembly(MyBase.[GetType]())
        ' Creates an instance of the runtime type by full name, ignoring case. This requires a
        ' public parameterless constructor; an unknown type name yields Nothing.
        Return DirectCast(assm.CreateInstance(MyBase.[GetType]().FullName, True), DataSet)
    End Function

#Region "Schemanedladdning"

    ''' <summary>
    ''' Ladda schema för schemanedladdning.
    ''' </summary>
    Protected Overrides Function ShouldSerializeTables() As Boolean
        ' Tables are not serialized as a separate property, because the included schema carries
        ' them.
        Return False
    End Function

    ''' <summary>
    ''' Ladda schema för schemanedladdning.
    ''' </summary>
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        ' Relations are likewise left to the included schema.
        Return False
    End Function

#End Region

#End Region

#Region "Komprimering"

#Region "Påplussa/framräkna eventuella derivates/calculated columns"

    ''' <summary>
    ''' Påplussa/framräkna eventuella derivates/calculated columns.
    ''' </summary>
    ''' <param name="dtTable">DataTable.</param>
    Private Sub CalcValues(dtTable As DataTable)

        Try
            If (dtTable IsNot Nothing) AndAlso (dtTable.Rows IsNot Nothing) AndAlso (dtTable.Rows.Count > 0) Then
                ' Loopa alla rader i tabellen
                For Each drDataRow As CYNORIXDataRow In dtTable.Rows.OfType(Of CYNORIXDataRow)()
                    drDataRow.CalcValues()
                Next
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid beräkning av fält med metodanrop för en tabell.", ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Påplussa/framräkna eventuella derivates/calculated columns.
    ''' </summary>
    ''' <param name="dtTable">DataTable.</param>
    ''' <param name="bCalcValueColumns">Beräkna värden?</param>
    Protected Friend Sub CalcValues(dtTable As DataTable, bCalcValueColumns As Boolean)

        ' Errors are already logged in the inner call and are passed on to the caller.
        Try
            If bCalcValueColumns Then
                Me.CalcValues(dtTable)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Påplussa/framräkna eventuella derivates/calculated columns.
    ''' </summary>
    Private Sub CalcValues()

        Try
            If Me.Tables IsNot Nothing Then
                ' Loopa alla tabeller i datasetet
                For Each dtDataTable As DataTable In Me.Tables
                    ' The first failing table stops calculation for the tables after it.
                    Me.CalcValues(dtDataTable)
                Next
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid beräkning av fält med metodanrop för alla tabeller i datasetet.", ex)
            Throw ex
        End Try

    End Sub

#End Region

#Region "Sätt eller tag bort AutoIncrement för radnummer"

    Protected Friend Sub SetAutoIncrement(dtTable As DataTable, bAutoIncrement As Boolean)
        Try
            ' Only a column named exactly RowIndexNumber is affected; tables without one are left
            ' as they are.
            If (dtTable IsNot Nothing) AndAlso (dtTable.Columns.Contains(CYNORIXDataRow.VAL_ROW_INDEX_NUMBER)) Then
                dtTable.Columns(CYNORIXDataRow.VAL_ROW_INDEX_NUMBER).AutoIncrement = bAutoIncrement
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetAutoIncrement(bAutoIncrement As Boolean)

        Try
            If Me.Tables IsNot Nothing Then
                Dim dtDataTable As DataTable
                ' Loopa alla tabeller i datasetet
                For Each dtDataTable In Me.Tables
                    Me.SetAutoIncrement(dtDataTable, bAutoIncrement)
                Next
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid sätta autoincrement för radnummer i alla tabeller i datasetet.", ex)
            Throw ex
        End Try

    End Sub

#End Region

#End Region

#Region "Uppdatera innehåll i tabeller och vyer"

#Region "Tömma/rensa"

    ''' <summary>
    ''' Tömma en tabell före datahämtning från binär serialiserad dataset.
    ''' </summary>
    ''' <param name="dtTable">DataTable.</param>
    ''' <param name="bClearBeforeFill">Töm tabeller före datahämtning.</param>
    Protected Friend Sub ClearBeforeFill(dtTable As DataTable, Optional bClearBeforeFill As Boolean = True)

        Try
            If dtTable IsNot Nothing Then
                If bClearBeforeFill = True Then
                    dtTable.Clear()
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Runs a full collection even when nothing was cleared. The all-tables overload
            ' therefore collects once per table.
            GC.Collect()
        End Try

    End Sub

    ''' <summary>
    ''' Tömma alla tabeller i CYNORIXDataset före datahämtning från binär serialiserad dataset.
    ''' </summary>
    ''' <param name="bClearBeforeFill">Töm tabeller före datahämtning.</param>
    Protected Friend Sub ClearBeforeFill(Optional bClearBeforeFill As Boolean = True)

        Try
            If Me.Tables IsNot Nothing Then
                If bClearBeforeFill = True Then
                    Dim dtDataTable As DataTable
                    ' Loopa alla tabeller i datasetet
                    For Each dtDataTable In Me.Tables
                        Me.ClearBeforeFill(dtDataTable, bClearBeforeFill)
                    Next
                End If
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid tömma alla tabeller i datasetet.", ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Tömma alla tabeller i CYNORIXDataset före datahämtning från binär serialiserad dataset.
    ''' </summary>
    ''' <param name="dsDataset">CYNORIXDataset.</param>
    ''' <param name="bClearBeforeFill">Töm tabeller före datahämtning.</param>
    Public Shared Sub ClearBeforeFill(dsDataset As DataSet, Optional bClearBeforeFill As Boolean = True)

        Try
            If (dsDataset IsNot Nothing) AndAlso (dsDataset.Tables IsNot Nothing) Then
                If bClearBeforeFill = True Then
                    For Each dtDataTable As DataTable In dsDataset.Tables
                        ' Per-table errors are discarded, so one failing table does not stop the
                        ' others from being cleared.
                        Try
                            dtDataTable.Clear()
                        Catch ex As Exception
                        Finally
                            GC.Collect()
                        End Try
                    Next
                End If
            End If
        Catch ex As Exception
            LogManager.GetCurrentClassLogger().ErrorException("Fel vid tömma alla tabeller i datasetet.", ex)
            Throw ex
        End Try

    End Sub

#End Region

#Region "Fel"

    ''' <summary>
    ''' Nollställa fel i en tabell.
    ''' </summary>
    ''' <param name="dtTable">DataTable.</param>
    Protected Friend Shared Sub ClearErrors(dtTable As DataTable)

        Try
            ' Tables without row errors are skipped entirely.
            If (dtTable IsNot Nothing) AndAlso (dtTable.Rows IsNot Nothing) AndAlso (dtTable.HasErrors) Then
                ' Loopa alla rader i tabellen
                For Each drDataRow As DataRow In dtTable.Rows
                    drDataRow.ClearErrors()
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Nollställa fel i alla tabeller i CYNORIXDataset.
    ''' </summary>
    ''' <param name="dsDataset">CYNORIXDataset.</param>
    Public Shared Sub ClearErrors(dsDataset As DataSet)

        Try
            ' When the set reports no errors, no table is visited.
            If (dsDataset IsNot Nothing) AndAlso (dsDataset.Tables IsNot Nothing) AndAlso (dsDataset.HasErrors) Then
                ' Loopa alla tabeller i datasetet
                For Each dtTable As DataTable In dsDataset.Tables
                    CYNORIXDataSet.ClearErrors(dtTable)
                Next
            End If
        Catch ex As Exception
            LogManager.GetCurrentClassLogger().ErrorException("Fel vid nollställa fel i alla tabeller i datasetet.", ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Nollställa fel i alla tabeller i CYNORIXDataset.
    ''' </summary>
    Public Sub ClearErrors()

        ' The cast selects the Shared DataSet overload instead of calling this method again.
        ClearErrors(CType(Me, DataSet))

    End Sub

#End Region

#End Region

#Region "Läs data från datasetet"

    ''' <summary>
    ''' Läs data från xml-dokument till CYNORIXDataset.
    ''' </summary>
    ''' <param name="xmlDoc">XmlDoc.</param>
    Public Overloads Sub ReadXml(xmlDoc As XmlDocument)

        Try
            ' A missing document, a missing root or a document without child nodes is ignored
            ' without an error.
            If (xmlDoc IsNot Nothing) _
            AndAlso (xmlDoc.DocumentElement IsNot Nothing) _
            AndAlso (xmlDoc.HasChildNodes) Then
                ' AutoIncrement is switched on before reading, so rows without a RowIndexNumber
                ' receive one. It is not switched off again afterwards.
                Me.SetAutoIncrement(True)
                ' InferTypedSchema infers typed columns only for elements that the existing schema
                ' does not already define.
                MyBase.ReadXml(New StringReader(xmlDoc.OuterXml), XmlReadMode.InferTypedSchema)
                ' Recalculates derived values in every table, not only the tables the XML touched.
                ' Rows that are not CYNORIXDataRow rows, such as those of inferred tables, are skipped.
                Me.CalcValues()
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid läsa typat dataset från xml-dokument.", ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Läs data från XmlTextReader till CYNORIXDataset.
    ''' </summary>
    ''' <param name="xmlDataReader">XmlTextReader.</param>
    Public Overloads Sub ReadXml(xmlDataReader As XmlTextReader)

        Try
            If xmlDataReader IsNot Nothing Then
                Me.SetAutoIncrement(True)
                MyBase.ReadXml(xmlDataReader, XmlReadMode.InferTypedSchema)
                Me.CalcValues()
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid läsa typat dataset från xml-dokument.", ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Läs data från xml-nod till CYNORIXDataset.
    ''' </summary>
    ''' <param name="xmlNode">XmlNode/nod.</param>
    Public Sub ReadXmlNode(xmlNode As XmlNode)

        Try
            ' A node without child nodes is ignored, so a leaf element loads nothing.
            If (xmlNode IsNot Nothing) AndAlso (xmlNode.HasChildNodes) Then
                Me.SetAutoIncrement(True)
                MyBase.ReadXml(New StringReader(xmlNode.OuterXml), XmlReadMode.InferTypedSchema)
                Me.CalcValues()
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid läsa typat dataset från xml-nod.", ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Läs data från xml-dokument till CYNORIXDataset.
    ''' </summary>
    Protected Overrides Sub ReadXmlSerializable(reader As XmlReader)

        ' With an included schema, Reset drops every table and relation, including those from
        ' InitClass, and the schema is rebuilt from the stream.
        If Me.DetermineSchemaSerializationMode(reader) = SchemaSerializationMode.IncludeSchema Then
            Me.Reset()
            Dim ds As New DataSet()
            ds.ReadXml(reader)

            If ds.Tables(Me.TableName) IsNot Nothing Then
                Me.Tables.Add(ds.Tables(Me.TableName).Clone())
            End If

            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
        Else
            ' Without an included schema, data is read into the existing tables.
            MyBase.ReadXml(reader)
        End If

    End Sub

#End Region

#Region "Hämta schema för dataset/tabell"

    ''' <summary>
    ''' Hämta schema för dataset/tabell.
    ''' </summary>
    ''' <returns>Schema.</returns>
    Protected Friend Function GetSchemaSerializable() As XmlSchema

        Dim stream As New MemoryStream()
        Me.WriteXmlSchema(New XmlTextWriter(stream, Nothing))
        ' Rewinding is required; otherwise the reader starts at the end of the stream and finds no
        ' schema.
        stream.Position = 0
        Return XmlSchema.Read(New XmlTextReader(stream), Nothing)

    End Function

#End Region

#Region "Läs in data i datasetet"

    ''' <summary>
    ''' The table must be added before the adapter is stored, because the adapter is keyed by the
    ''' table's position in Tables. Stored any earlier, the position lookup would not find the
    ''' table.
    ''' </summary>
    Protected Sub AddTable(dtTable As DataTable, taAdapter As CYNORIXTableAdapter)
        Me.Tables.Add(dtTable)
        taAdapter.DefaultTable = dtTable
        Me.TableAdapter(dtTable) = taAdapter
    End Sub

#End Region

#Region "Lägg till relationer"

    ''' <summary>
    ''' Lägg till relation.
    ''' </summary>
    ''' <param name="parentColumn">DataColumn i förälder.</param>
    ''' <param name="childColumn">DataColumn i barn.</param>
    ''' <param name="bNested">Sätt nestad egenskap (skriv ut standard tabell).</param>
    Public Sub AddRelation(ByVal parentColumn As DataColumn, _
                           ByVal childColumn As DataColumn, _
                           Optional ByVal bNested As Boolean = True)

        ' The name is "FK_" plus the child table name plus "_" plus the parent table name. For
        ' example, child OrderLine and parent Order give FK_OrderLine_Order. A second relation
        ' between the same two tables gets the same name, which the relation collection rejects.
        ' When nested, child rows are written inside their parent element in XML.
        Dim relation As DataRelation = New DataRelation("FK_" & childColumn.Table.TableName & "_" & parentColumn.Table.TableName, parentColumn, childColumn)
        relation.Nested = bNested
        Me.Relations.Add(relation)

    End Sub

    ''' <summary>
    ''' Lägg till relation.
    ''' </summary>
    ''' <param name="parentColumns">DataColumnar i förälder.</param>
    ''' <param name="childColumns">DataColumnar i barn.</param>
    ''' <param name="bNested">Sätt nestad egenskap (skriv ut standard tabell).</param>
    Public Sub AddRelation(ByVal parentColumns() As DataColumn, _
                           ByVal childColumns() As DataColumn, _
                           Optional ByVal bNested As Boolean = True)

        ' The name comes from the first column of each array, so both arrays must be non-empty.
        ' The column counts must match for the relation to be created.
        Dim relation As DataRelation = New DataRelation("FK_" & childColumns(0).Table.TableName & "_" & parentColumns(0).Table.TableName, parentColumns, childColumns)
        relation.Nested = bNested
        Me.Relations.Add(relation)

    End Sub

#End Region

#Region "InitClass skapar kopplingarna till alla tabeller"

    ''' <summary>
    ''' Derived sets add their tables here. It is called from the base constructor, before the
    ''' derived constructor body and field initializers run, so an override must not depend on
    ''' derived fields.
    ''' </summary>
    Protected Friend Overridable Sub InitClass()


    End Sub

    Protected Friend Sub InitClass(ByVal sDataSetName As String, _
                                   ByVal dtTable As DataTable, _
                                   ByVal taAdapter As CYNORIXTableAdapter, _
                                   Optional ByVal bEnforceConstraints As Boolean = True, _
                                   Optional ByVal bFillReversible As Boolean = False, _
                                   Optional ByVal bAlwaysFillAll As Boolean = False)

        Me.DataSetName = sDataSetName

        Me.Prefix = ""
        Me.EnforceConstraints = bEnforceConstraints
        Me.FillReversible = bFillReversible
        ' The parameter defaults to False while the property defaults to True. Calling this
        ' without the argument therefore turns AlwaysFillAll off.
        Me.AlwaysFillAll = bAlwaysFillAll
        Me.SchemaSerializationMode = SchemaSerializationMode.IncludeSchema
        Me.AddTable(dtTable, taAdapter)

    End Sub

    Public Shared Function GetTypedTableSchema(ByVal xs As XmlSchemaSet, _
                                               ByVal xmlSchema As XmlSchema, _
                                               ByVal sNamespace As String, _
                                               ByVal sTableName As String) As XmlSchemaComplexType

        ' Describes the table as any number of schema elements followed by one diffgram element.
        ' The attributes carry the namespace and the table type name; for example, table Orders
        ' gives OrdersDataTable.
        Dim type As New XmlSchemaComplexType()
        Dim sequence As New XmlSchemaSequence()
        Dim any As New XmlSchemaAny()
        any.Namespace = "http://www.w3.org/2001/XMLSchema"
        any.MinOccurs = New Decimal(0)
        any.MaxOccurs = Decimal.MaxValue
        any.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
        sequence.Items.Add(any)

        Dim any1 As New XmlSchemaAny()
        any1.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
        any1.MinOccurs = New Decimal(1)
        any1.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
        sequence.Items.Add(any1)

        Dim attribute1 As New XmlSchemaAttribute()
        attribute1.Name = "namespace"
        attribute1.FixedValue = sNamespace
        type.Attributes.Add(attribute1)

        Dim attribute2 As New XmlSchemaAttribute()
        attribute2.Name = "tableTypeName"
        attribute2.FixedValue = sTableName & "DataTable"
        type.Attributes.Add(attribute2)

        type.Particle = sequence
        Dim dsSchema As XmlSchema = xmlSchema
        ' The schema is added only when the set holds no byte-identical schema for the same target
        ' namespace. Serialized lengths are compared first, then the bytes one by one.
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As New MemoryStream()
            Dim s2 As New MemoryStream()
            Try
                Dim schema As [XmlSchema] = Nothing
                dsSchema.Write(s1)
                Dim schemas As IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator()
                Do While schemas.MoveNext()
                    schema = (CType(schemas.Current, XmlSchema))
                    s2.SetLength(0)
                    schema.Write(s2)
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0

                        ' Stops at the first differing byte. Reaching the end of s1 means every
                        ' byte matched, and the existing schema is reused.
                        Do While ((s1.Position <> s1.Length) AndAlso (s1.ReadByte() = s2.ReadByte()))


                        Loop
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If

                Loop
            Finally
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If
        xs.Add(dsSchema)
        Return type

    End Function

    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)


    End Sub

    Public Shared Function GetTypedDataSetSchema(ByVal xs As XmlSchemaSet, ByVal xmlSchema As XmlSchema, ByVal sNamespace As String) As XmlSchemaComplexType

        Dim type As New XmlSchemaComplexType()
        Dim sequence As New XmlSchemaSequence()
        Dim any As New XmlSchemaAny()

        any.Namespace = sNamespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As XmlSchema = xmlSchema
        ' Same duplicate check as for table schemas: an identical serialized schema already in the
        ' set is not added again.
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As New MemoryStream()
            Dim s2 As New MemoryStream()
            Try
                Dim schema As XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator()
                Do While schemas.MoveNext()
                    schema = (CType(schemas.Current, XmlSchema))
                    s2.SetLength(0)
                    schema.Write(s2)
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0

                        Do While ((s1.Position <> s1.Length) _
                                    AndAlso (s1.ReadByte() = s2.ReadByte()))

                        Loop
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If

                Loop
            Finally
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If
        xs.Add(dsSchema)
        Return type

    End Function

    Public Shared Function GetTypedDataSetSchema(xs As XmlSchemaSet) As XmlSchemaComplexType

        ' Being Shared, this always builds a plain CYNORIXDataSet. Its schema contains only what
        ' the base InitClass adds, never a derived set's tables.
        Dim ds As New CYNORIXDataSet()
        ds = DirectCast(ds.CreateInstance(), CYNORIXDataSet)
        Return CYNORIXDataSet.GetTypedDataSetSchema(xs, ds.GetSchemaSerializable(), ds.Namespace)

    End Function

#End Region

#Region "Totalt antal rader i datasetet"

    Public Function TotalRowsCount() As ULong

        Dim dtDataTable As DataTable
        Dim ulRowsCount As ULong = 0

        If (Me.Tables IsNot Nothing) AndAlso (Me.Tables.Count > 0) Then
            For Each dtDataTable In Me.Tables
                If (dtDataTable.Rows IsNot Nothing) AndAlso (dtDataTable.Rows.Count > 0) Then
                    ' An empty set, or a set with only empty tables, gives 0.
                    ulRowsCount += dtDataTable.Rows.Count
                End If
            Next
        End If

        Return ulRowsCount

    End Function

#End Region

#Region "Plocka ut vyerna"

    ''' <summary>
    ''' Kopiera datavyer.
    ''' </summary>
    ''' <returns>Kopia av dataset med datavyer.</returns>
    Public Function CopyDataViews() As CYNORIXDataSet

        Return CType(CYNORIXDataSet.CopyDataViews(CType(Me, DataSet)), CYNORIXDataSet)

    End Function

    ''' <summary>
    ''' Kopiera de data som visas i datavyerna till ett nytt data set (ingen av dessa kopplade till databasen).
    ''' </summary>
    ''' <param name="dsFromDataset">Dataset att kopiera data från.</param>
    ''' <returns>Dataset med kopia av datavyerna.</returns>
    Public Shared Function CopyDataViews(dsFromDataset As DataSet) As DataSet

        Dim dsDataview As DataSet = Nothing

        Try
            If (dsFromDataset IsNot Nothing) Then
                ' Initiera det dataset/data view som skall spegla datavyerna
                dsDataview = dsFromDataset.Clone()

                If (dsDataview IsNot Nothing) AndAlso (dsDataview.Tables IsNot Nothing) Then
                    For Each dtTable As DataTable In dsDataview.Tables

                        ' The view comes from DefaultViewManager, so each table's filter, sort and
                        ' row-state settings apply. ToTable copies only the visible rows, in view
                        ' order.
                        Dim dtDataView As DataTable = dsFromDataset.DefaultViewManager.CreateDataView(dsFromDataset.Tables(dtTable.TableName)).ToTable()

                        ' Loopa alla rader från datavyn
                        If (dtDataView IsNot Nothing) AndAlso (dtDataView.Rows IsNot Nothing) Then
                            For Each drDataRow As DataRow In dtDataView.Rows
                                dtTable.ImportRow(drDataRow)
                            Next
                        End If

                    Next
                End If
            End If
        Catch ex As Exception
            LogManager.GetCurrentClassLogger().ErrorException("Fel vid klona datavyer för alla tabeller i datasetet.", ex)
            Throw ex
        Finally
            Try
                ' Wrapped separately, so a failure here cannot replace the exception being
                ' rethrown.
                GC.Collect()
            Catch ex As Exception
            End Try
        End Try

        Return dsDataview

    End Function

#End Region

#End Region

End Class

''' <summary>
''' Closes the generic table over CYNORIXDataRow so a concrete, non-inheritable table type exists.
''' </summary>
Public NotInheritable Class CYNORIXDataTableClass
    Inherits CYNORIXDataTable(Of CYNORIXDataRow)

End Class

#End Region
