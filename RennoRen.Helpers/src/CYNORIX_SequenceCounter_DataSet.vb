Imports NLog

''' <summary>Kolumn för sekvensräknare.</summary>
Public Class CYNORIXSequenceCounterColumn
    Inherits CYNORIXDataColumn

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Kolumn som sätts automatisk under uppdateringsbearbetningen
    ''' </summary>
    ''' <param name="sColumnName">Namn på datafält.</param>
    ''' <param name="sCaption">Visningsnamn.</param>
    ''' <param name="dataType">Datatyp</param>
    ''' <param name="lStartValue">Startvärde för nästa sekvensnummer.</param>
    ''' <param name="iStepValue">Stegvärde.</param>
    ''' <param name="bReadOnly">Endast läsa?</param>
    ''' <param name="bListOfValue">True, funktionen ListOfValues används i gränssnittet. Ska inte nyttjas då nyckelvärden utelämnas.</param>
    ''' <param name="eOrderBy">Sortering av datarader stigande eller fallande. None gör att kolumnen inte används vid sortering.  Ascending eller Descending anger vad som används i första hand.</param>
    ''' <param name="iSortOrder">Sorteringsordning om flera kolumner ska sorteras. Används i samband med ORDER BY i SQL.</param>
    ''' <param name="sSourceName">Namn på fält i databas om den skiljer sig.</param>
    ''' <param name="sSequenceName">Namn på sekvensen.</param>
    ''' <param name="bGetMax">Om det ska sökas efter aktuellt sekvensvärde med största nummrer.</param>
    ''' <param name="eColumnMapping">Anger hur kolumnen mappas till XML-fil när den exporteras.</param>
    Public Sub New(sColumnName As String,
                   sCaption As String,
                   dataType As System.Type,
                   Optional lStartValue As Long = 1,
                   Optional iStepValue As Integer = 1,
                   Optional bReadOnly As Boolean = False,
                   Optional bListOfValue As Boolean = True,
                   Optional eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None,
                   Optional iSortOrder As UInteger = 0,
                   Optional sSourceName As String = Nothing,
                   Optional sSequenceName As String = Nothing,
                   Optional bGetMax As Boolean = True,
                   Optional eColumnMapping As System.Data.MappingType = System.Data.MappingType.Element)
        MyBase.New(sColumnName, sCaption, dataType, -1, Nothing, False, True, False, bReadOnly, bListOfValue, eOrderBy, iSortOrder, sSourceName, True, Nothing, Nothing, eColumnMapping)
        ' Stored one below the requested start: a start of 1 is kept as 0.
        Me.SequenceStart = lStartValue - 1
        Me.SequenceStep = iStepValue
        Me.SequenceGetMax = bGetMax
        Me.SequenceName = sSequenceName
        ' New rows are numbered -1, -2, -3 ... by the column itself.
        Me.AutoIncrementSeed = -1
        Me.AutoIncrementStep = -1
        Me.SequenceEnabled = True
        Me.AutoIncrement = True
    End Sub

End Class

''' <summary>
''' Datarad för nummerserier.
''' </summary>
Public Class CYNORIXSequenceCounterDataRow
    Inherits CYNORIXDataRow

    ''' <summary> Namn på kolumn: SequenceName, Datatyp: String, Max storlek: 200, Unik nyckel: True</summary>
    Public Const COL_SEQUENCE_NAME As String = "SequenceName"

    ''' <summary> Namn på kolumn: CounterValue, Datatyp: Long, Standardvärde: 0</summary>
    Public Const COL_COUNTER_VALUE As String = "CounterValue"

    ''' <summary> Namn på kolumn: StepValue, Datatyp: Long, Standardvärde: 1</summary>
    Public Const COL_STEP_VALUE As String = "StepValue"

    ''' <summary> Sekvensnamn.</summary>
    Public Overloads Property SequenceName As String
        Get
            SequenceName = Me.Item(COL_SEQUENCE_NAME)
        End Get
        Set(Value As String)
            Me.Item(COL_SEQUENCE_NAME) = Value
        End Set
    End Property

    ''' <summary> Aktuellt sekvensvärde.</summary>
    Public Overloads Property CounterValue As Long
        Get
            CounterValue = Me.Item(COL_COUNTER_VALUE)
        End Get
        Set(Value As Long)
            Me.Item(COL_COUNTER_VALUE) = Value
        End Set
    End Property

    ''' <summary> Stegvärde.</summary>
    Public Overloads Property StepValue As Long
        Get
            StepValue = Me.Item(COL_STEP_VALUE)
        End Get
        Set(Value As Long)
            Me.Item(COL_STEP_VALUE) = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    ''' <summary>Kontroll av inmatat värde i kolumn.</summary>
    ''' <param name="sColumnName">Kolumnnamn som ska kontrolleras.</param>
    ''' <param name="oValue">Innehåller värdet som är inmatad i cellen. Kan formateras och returneras i objektvariabeln.</param>
    ''' <returns>Om det returneras ett textvärde ska det handla om ett felmeddelande. Inget textvärde returneras om inget fel upptäckts.</returns>
    Protected Overrides Function CheckItem(sColumnName As String, ByRef oValue As Object) As String
        ' An empty string means the value passed.
        CheckItem = ""
        ' Counter values of -1 and above pass, and -2 is rejected. The step must be at least
        ' 1. CLng throws on values it cannot convert, such as DBNull, instead of returning a
        ' message.
        Select Case sColumnName
            Case COL_SEQUENCE_NAME
                'Inga restriktioner.
            Case COL_COUNTER_VALUE
                'Säkerställ att värdet inte är mindre än -1.
                If (CLng(oValue) < -1) Then
                    CheckItem = "Sekvensräknaren måste vara >= 0"
                End If
            Case COL_STEP_VALUE
                'Säkerställ att värdet är positivt.
                If (CLng(oValue) < 1) Then
                    CheckItem = "Sekvenssteget måste vara > 0"
                End If
            Case Else
                CheckItem = MyBase.CheckItem(sColumnName, oValue)
        End Select

    End Function

    ''' <summary>
    ''' Hämtar nästa sekvensnummer och räknar upp sekvensräknaren.
    ''' </summary>
    ''' <param name="iNumberOfRows">Antal rader att hämta nästa sekvensräknare för.</param>
    ''' <param name="iStepValue">Innehåller aktuellt steg om ökning ska göras automatiskt.</param>
    ''' <returns>Första sekvensnumret.</returns>
    Public Function NextSequence(iNumberOfRows As Integer, ByRef iStepValue As Integer) As Long
        ' Reserves iNumberOfRows numbers at once and returns the first. For example, counter
        ' 10, step 5 and 3 rows returns 15 and leaves the counter at 25, so 15, 20 and 25 are
        ' taken. With 0 rows the first number is returned but the counter does not move, so
        ' the same number comes back next time. A step above Integer.MaxValue, or a
        ' rows-times-step product past it, throws OverflowException.
        iStepValue = Me.StepValue
        NextSequence = Me.CounterValue + iStepValue
        Me.CounterValue = Me.CounterValue + (iNumberOfRows * iStepValue)
    End Function

End Class

''' <summary>
''' Named number series keyed on SequenceName. For one or more rows, CounterValue holds the last
''' number NextSequence reserved.
''' </summary>
Public Class CYNORIXSequenceCounterDataTable
    Inherits CYNORIXDataTable(Of CYNORIXSequenceCounterDataRow)

    Public Const TXT_TABLENAME As String = "CYNORIXSequenceCounter"

    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    Public ReadOnly Property SequenceNameColumn As DataColumn
        Get
            SequenceNameColumn = Me.Columns("SequenceName")
        End Get
    End Property

    Public ReadOnly Property CounterValueColumn As DataColumn
        Get
            CounterValueColumn = Me.Columns("CounterValue")
        End Get
    End Property

    Public ReadOnly Property StepValueColumn As DataColumn
        Get
            StepValueColumn = Me.Columns("StepValue")
        End Get
    End Property

    Public Sub New()
        MyBase.New(TXT_TABLENAME)
    End Sub

    ''' <summary>
    ''' Konstrukor som också sparar namnrymden.
    ''' </summary>
    Protected Sub New(table As DataTable)
        MyBase.New(table)
    End Sub

    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Function AddRow(SequenceName As String, CounterValue As Long, StepValue As Integer) As CYNORIXSequenceCounterDataRow

        ' ItemArray follows the column order set by InitClass: SequenceName, CounterValue,
        ' StepValue, then CreatedDate and RevisionDate. RowIndexNumber is left out. A name
        ' already present makes Rows.Add throw ConstraintException.
        Dim dtCreatedDate As Date = DateTime.Now()
        Dim dtRevisionDate As Date = DateTime.Now()

        AddRow = DirectCast(Me.NewRow(), CYNORIXSequenceCounterDataRow)
        Dim columnValuesArray() As Object = New Object() {SequenceName, CounterValue, StepValue, dtCreatedDate, dtRevisionDate}
        AddRow.ItemArray = columnValuesArray
        Me.Rows.Add(AddRow)
    End Function

    Public Function FindRow(sSequenceName As String) As CYNORIXSequenceCounterDataRow
        ' Works because the unique constraint in InitClass is the primary key. Returns Nothing
        ' when the name is not found.
        FindRow = DirectCast(Me.Rows.Find(New Object() {sSequenceName}), CYNORIXSequenceCounterDataRow)
    End Function

    Protected Overrides Sub InitClass()
        Try
            Dim dcNummer As DataColumn

            dcNummer = New CYNORIXDataColumn("SequenceName", "Sekvensnamn", GetType(String), 200, Nothing, False, True, False, False, True, CYNORIXDataRow.OrderByEnum.None, 0, Nothing, True, Nothing, Nothing, System.Data.MappingType.Element)

            Me.Columns.Add(dcNummer)

            ' The third argument makes this constraint the table's primary key, which FindRow
            ' relies on.
            Me.Constraints.Add(New UniqueConstraint("PK_CYNORIXSequenceCounter", New DataColumn() {dcNummer}, True))

            ' Defaults of 0 for the counter and 1 for the step lie within the ranges CheckItem
            ' accepts.
            Me.Columns.Add(New CYNORIXDataColumn("CounterValue", "Sekvensvärde", GetType(Long), -1, 0, False, True, True, False, True, CYNORIXDataRow.OrderByEnum.None, 0, Nothing, True, Nothing, Nothing, System.Data.MappingType.Element))
            Me.Columns.Add(New CYNORIXDataColumn("StepValue", "Stegvärde", GetType(Long), -1, 1, False, True, True, False, True, CYNORIXDataRow.OrderByEnum.None, 0, Nothing, True, Nothing, Nothing, System.Data.MappingType.Element))

            ' Called after this table's own columns so that the date and row number columns
            ' follow them. AddRow depends on this order.
            MyBase.InitClass()
        Catch ex As Exception
            _logger.ErrorException("Fel vid initiering av tabell CYNORIXSequenceCounter.", ex)
            Throw ex
        End Try
    End Sub

End Class

'''<summary>
''' Dataset för att lagra interna databas nummerserier.
''' </summary>
Public Class CYNORIXSequenceCounterDataSet
    Inherits CYNORIXDataSet

    Public Const TXT_DATASETNAME As String = "CYNORIXSequenceCounterDataSet"

    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    Public Overrides Property TableName As String

    Public ReadOnly Property CYNORIXSequenceCounter As CYNORIXSequenceCounterDataTable
        Get
            CYNORIXSequenceCounter = Me.Table
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Me.TableName = CYNORIXSequenceCounterDataTable.TXT_TABLENAME
    End Sub

    ''' <summary>
    ''' Initiering av klassen. Ska enbart anropas av subklass.
    ''' </summary>
    Protected Friend Overrides Sub InitClass()
        Try
            InitClass(TXT_DATASETNAME, New CYNORIXSequenceCounterDataTable, New CYNORIXSequenceCounterDataSetTableAdapters.CYNORIXSequenceCounterTableAdapter, True, False, False)
        Catch ex As Exception
            _logger.ErrorException("Fel vid initiering av dataset CYNORIXSequenceCounterDataSet.", ex)
            Throw ex
        End Try
    End Sub

End Class

Namespace CYNORIXSequenceCounterDataSetTableAdapters

    '''<summary>
    '''Hanterare till egen tabell med nummerserier.
    '''</summary>
    Public Class CYNORIXSequenceCounterTableAdapter
        Inherits CYNORIXTableAdapter

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
