Imports NLog

'''<summary>
''' Klass för datatabell i CYNORIX-datamängd
''' </summary>
Public MustInherit Class CYNORIXDataTable(Of T)
    Inherits TypedTableBase(Of CYNORIXDataRow)

    Public Event CYNORIXRowFiniteStateChanged As CYNORIXRowFiniteStateChangedEventHandler
    Public Event CYNORIXRowFiniteStateError As CYNORIXRowFiniteStateChangedEventHandler

    ''' <summary>
    ''' Raised only when a handler is attached. ChangeFiniteState routes the row's
    ''' FiniteStateChanged here.
    ''' </summary>
    Protected Overloads Sub OnFiniteStateChanged(eArgs As CYNORIXFiniteStateChangedEventArgs)
        If (Not (Me.CYNORIXRowFiniteStateChangedEvent) Is Nothing) Then
            RaiseEvent CYNORIXRowFiniteStateChanged(Me, eArgs)
        End If
    End Sub

    Protected Overloads Sub OnFiniteStateError(eArgs As CYNORIXFiniteStateChangedEventArgs)
        If (Not (Me.CYNORIXRowFiniteStateErrorEvent) Is Nothing) Then
            RaiseEvent CYNORIXRowFiniteStateError(Me, eArgs)
        End If
    End Sub

    ''' <summary>
    ''' Forwards the row's FiniteStateChanged to this table's event only for the length of this
    ''' call. The handler is detached afterwards, so the table keeps no handler on the row.
    ''' Nothing arguments, or arguments without a row, do nothing.
    ''' </summary>
    Public Sub ChangeFiniteState(eArgs As CYNORIXFiniteStateChangedEventArgs)

        If (Not eArgs Is Nothing AndAlso Not eArgs.Row Is Nothing) Then
            Dim dr As CYNORIXDataRow
            dr = eArgs.Row
            AddHandler dr.FiniteStateChanged, AddressOf Me.OnFiniteStateChanged
            dr.ChangeFiniteState(eArgs)
            RemoveHandler dr.FiniteStateChanged, AddressOf Me.OnFiniteStateChanged
        End If

    End Sub

    Public ReadOnly Property CreatedDateColumn As CYNORIXDataColumn
        Get
            CreatedDateColumn = dcCreatedDate
        End Get
    End Property

    Public ReadOnly Property RevisionDateColumn As CYNORIXDataColumn
        Get
            RevisionDateColumn = dcRevisionDate
        End Get
    End Property

    Public ReadOnly Property RowIndexNumberColumn As CYNORIXDataColumn
        Get
            RowIndexNumberColumn = Me.Columns(CYNORIXDataRow.VAL_ROW_INDEX_NUMBER)
        End Get
    End Property

    Public ReadOnly Property GroupedRowIndexColumn As CYNORIXDataColumn
        Get
            GroupedRowIndexColumn = Me.Columns(CYNORIXDataRow.EXP_GROUPED_ROW_INDEX)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Count = Me.Rows.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As DataRow
        Get
            Item = Me.Rows(index)
        End Get
    End Property

    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    Dim dcFiniteStateColumn As CYNORIXFiniteStateColumn = Nothing

    ''' <summary>Kolumn för märkning av tillstånd.</summary>
    Public ReadOnly Property FiniteStateColumn() As CYNORIXFiniteStateColumn
        Get
            FiniteStateColumn = dcFiniteStateColumn
        End Get
    End Property

    Dim dcSequenceColumn As CYNORIXSequenceCounterColumn = Nothing

    Public ReadOnly Property SequenceColumn() As CYNORIXSequenceCounterColumn
        Get
            SequenceColumn = dcSequenceColumn
        End Get
    End Property

    Dim dcCreatedDate As CYNORIXDataColumn = Nothing
    Dim dcRevisionDate As CYNORIXDataColumn = Nothing
    Dim sSortExpression As String = Nothing

    Public ReadOnly Property SortExpression() As String
        Get
            SortExpression = sSortExpression
        End Get
    End Property

    Dim oTableAdapter As CYNORIXTableAdapter = Nothing

    Public ReadOnly Property TableAdapter() As CYNORIXTableAdapter
        Get
            ' The adapter is looked up from the owning data set on first use and then cached.
            ' While the table is outside a data set it stays Nothing, and the lookup is tried
            ' again on the next read. The owning set must be an CYNORIXDataSet or the cast fails.
            If (oTableAdapter Is Nothing AndAlso Not Me.DataSet Is Nothing) Then
                oTableAdapter = DirectCast(Me.DataSet, CYNORIXDataSet)(Me)
            End If
            TableAdapter = oTableAdapter
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(sTableName As String)
        ' InitClass, which subclasses override to add their own columns, runs inside BeginInit
        ' and EndInit.
        Me.TableName = sTableName
        Me.BeginInit()
        InitClass()
        Me.EndInit()
    End Sub

    ''' <summary>
    ''' Konstrukor som också sparar namnrymden.
    ''' </summary>
    Protected Sub New(dtTable As DataTable)
        MyBase.New()
        ' The source table must belong to a data set, since its DataSet is read without a
        ' check.
        Me.TableName = dtTable.TableName
        ' Case sensitivity, locale and namespace are copied only where the source table
        ' differs from its data set; otherwise this table keeps its own defaults. Locales are
        ' compared by name.
        If (dtTable.CaseSensitive <> dtTable.DataSet.CaseSensitive) Then
            Me.CaseSensitive = dtTable.CaseSensitive
        End If
        If (dtTable.Locale.ToString <> dtTable.DataSet.Locale.ToString) Then
            Me.Locale = dtTable.Locale
        End If
        If (dtTable.Namespace <> dtTable.DataSet.Namespace) Then
            Me.Namespace = dtTable.Namespace
        End If
        Me.Prefix = dtTable.Prefix
        Me.MinimumCapacity = dtTable.MinimumCapacity
    End Sub

    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>Virtuell sub som kan användas av ärvda klasser för att lägga till kolumner och sådant i datatabeller som enbart används på klientsidan.</summary>
    Protected Overridable Sub InitColumns()
    End Sub

    ''' <summary>
    ''' Marks the given columns as the created and revision date columns. Either may be Nothing
    ''' and is then left unset. Adds the hidden row number column and, when an expression is
    ''' given, the grouped row index column.
    ''' </summary>
    Protected Overloads Sub InitClass(dcCreatedDate As CYNORIXDataColumn, dcRevisionDate As CYNORIXDataColumn, Optional bCreateRowIndex As Boolean = True, Optional sGroupedExpression As String = Nothing, Optional bEnforceEmpty As Boolean = False)

        If Not dcCreatedDate Is Nothing Then
            Me.dcCreatedDate = dcCreatedDate
            Me.dcCreatedDate.CreatedDate = True
        End If

        If Not dcRevisionDate Is Nothing Then
            Me.dcRevisionDate = dcRevisionDate
            Me.dcRevisionDate.RevisionDate = True
        End If

        dcFiniteStateColumn = Me.Columns.OfType(Of CYNORIXFiniteStateColumn)().LastOrDefault()
        dcSequenceColumn = Me.Columns.OfType(Of CYNORIXSequenceCounterColumn)().LastOrDefault()

        If bCreateRowIndex Then
            'Lagra icke-fysisk kolumn med index på raden.
            Dim dcRowIndex As CYNORIXDataColumn
            ' Mapped Hidden, so it is not written as XML content. AutoIncrement is left off,
            ' so the seed and step apply only if it is turned on later.
            dcRowIndex = New CYNORIXValueColumn(CYNORIXDataRow.VAL_ROW_INDEX_NUMBER, "Radnummer", GetType(UInt64), -1, Nothing, True, False, True, CYNORIXDataRow.OrderByEnum.None, 0, System.Data.MappingType.Hidden)
            dcRowIndex.RowIndexNumber = True
            dcRowIndex.AutoIncrementSeed = 1
            dcRowIndex.AutoIncrementStep = 1
            dcRowIndex.AutoIncrement = False
            Me.Columns.Add(dcRowIndex)
        End If

        If Not String.IsNullOrEmpty(sGroupedExpression) Then
            'Lagra icke-fysisk kolumn med index på grupperad rad.
            Dim dcGroupedIndex As CYNORIXDataColumn
            dcGroupedIndex = New CYNORIXExpressionColumn(CYNORIXDataRow.EXP_GROUPED_ROW_INDEX, "Grupperat radnummer", GetType(UInt64), -1, Nothing, True, True, CYNORIXDataRow.OrderByEnum.None, 0, Nothing, Nothing, sGroupedExpression, System.Data.MappingType.Attribute)
            Me.Columns.Add(dcGroupedIndex)
        End If

        ' Must stay last. The sort expression is computed once here from the table, so it
        ' reflects only the columns present at this point.
        Me.sSortExpression = CYNORIXDataColumn.SortExpression(Me)

    End Sub

    Protected Overridable Overloads Sub InitClass()

        'Createddate
        Dim dcCreatedDate As CYNORIXDataColumn
        ' Subclasses add their own columns before calling this. CreatedDate and RevisionDate
        ' therefore follow them in column order, and the row number column comes last.
        dcCreatedDate = New CYNORIXDataColumn(CYNORIXDataRow.COL_CREATED_DATE, "Skapad datum", GetType(DateTime), -1, Nothing, True, True, False, False, False, CYNORIXDataRow.OrderByEnum.None, 0, Nothing, True, Nothing, Nothing, System.Data.MappingType.Element)
        Me.Columns.Add(dcCreatedDate)

        '  Namn på fält för senast ändrad datum där värdet lagras när raden ändras.
        Dim dcRevisionDate As CYNORIXDataColumn
        dcRevisionDate = New CYNORIXDataColumn(CYNORIXDataRow.COL_REVISION_DATE, "Ändrad datum", GetType(DateTime), -1, Nothing, True, True, True, False, False, CYNORIXDataRow.OrderByEnum.None, 0, Nothing, True, Nothing, Nothing, System.Data.MappingType.Element)
        Me.Columns.Add(dcRevisionDate)

        ' Both date columns are always passed, a row number column is always created, and no
        ' grouped column is added.
        InitClass(dcCreatedDate, dcRevisionDate, True, Nothing, False)

    End Sub

    Protected Overrides Function GetRowType() As System.Type
        Return GetType(CYNORIXDataRow)
    End Function

    ''' <summary>Kopierar datatabellens struktur. Inga rader som skapats kopieras.</summary>
    Public Overloads Overrides Function Clone() As DataTable
        Return CreateInstance()
    End Function

    ''' <summary>Överför rader från angiven datatabell. Matchning mellan kolumner av samma namn.</summary>
    Public Sub MergeRaw(dtFromTable As DataTable)
        ' ImportRow keeps each row's state and original values. A row that breaks a constraint
        ' of this table throws and stops the loop; rows imported before it stay.
        If (Not dtFromTable Is Nothing AndAlso Not dtFromTable.Rows Is Nothing) Then
            Dim dr As DataRow
            For Each dr In dtFromTable.Rows
                Me.ImportRow(dr)
            Next
        End If
    End Sub

    Protected Overrides Function NewRowFromBuilder(builder As System.Data.DataRowBuilder) As System.Data.DataRow
        ' Finds the row type by name: every "DataTable" in the full type name becomes
        ' "DataRow". For example, RennoRen.Helpers.CYNORIXSequenceCounterDataTable gives
        ' RennoRen.Helpers.CYNORIXSequenceCounterDataRow. The row type must be in the same assembly
        ' and have a DataRowBuilder constructor. The name match ignores case. If no type
        ' matches, Assembly.CreateInstance returns Nothing.
        Return DirectCast(System.Reflection.Assembly.GetAssembly(Me.GetType()).CreateInstance(Me.GetType().FullName.Replace("DataTable", "DataRow"), True, System.Reflection.BindingFlags.Default, Nothing, New Object() {builder}, System.Globalization.CultureInfo.CurrentCulture, Nothing), DataRow)
    End Function

    ''' <summary>Lägger till befintlig rad till samlingen. Dubbletter godkänns ej för unik nyckel.</summary>
    ''' <param name="drRow">Befintlig, påfylld, CYNORIXDataRow-rad som ska föras in i tabellen.</param>
    Public Sub AddRow(drRow As CYNORIXDataRow)
        Me.Rows.Add(drRow)
    End Sub

    ''' <summary>
    ''' Skapar en ny rad utan ifyllda värden.  Dubbletter godkänns ej för unik nyckel.
    ''' </summary>
    Public Overridable Function AddNewRow() As CYNORIXDataRow
        ' Lägger till ny rad. Dubbletter godkänns ej för unik nyckel.
        AddNewRow = DirectCast(NewRow(), CYNORIXDataRow)
        ' The row is added before any value is set, so key and unique constraints are checked
        ' against default values.
        Me.Rows.Add(AddNewRow)
    End Function

    ''' <summary>Hitta datarad (DataRow) i tabellen utifrån nyckelvärden.</summary>
    ''' <Param name="arrKeys">Anger kolumnerna och värdet som söks efter.</Param>
    Public Overridable Function FindRow(arrKeys As Object()) As CYNORIXDataRow
        FindRow = Nothing
        Try
            ' Values must be given in PrimaryKey column order. Rows.Find throws when the table
            ' has no primary key and returns Nothing when no row matches.
            FindRow = DirectCast(Me.Rows.Find(arrKeys), CYNORIXDataRow)
        Catch ex As Exception
            _logger.ErrorException("Fel vid sökning av datarad med nyckelvärden.", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>Hitta datarad (DataRow) i tabellen utifrån namngivna nycklar.</summary>
    ''' <Param name="dicKeys">Anger namngivna kolumner och värden som söks efter.</Param>
    Public Overridable Function FindRow(dicKeys As Collections.Specialized.OrderedDictionary) As CYNORIXDataRow
        Dim arrKeys As Object()
        FindRow = Nothing
        arrKeys = New Object() {}
        Try
            ' Values are taken in PrimaryKey order whatever the dictionary order. Names
            ' outside the key are ignored, and a missing key column throws ArgumentException.
            ' Every key column must be an CYNORIXDataColumn for the loop cast.
            If (Not dicKeys Is Nothing AndAlso dicKeys.Count > 0 AndAlso Not Me.PrimaryKey Is Nothing AndAlso Me.PrimaryKey.Count > 0) Then
                Dim cynorixColumn As CYNORIXDataColumn
                For Each cynorixColumn In Me.PrimaryKey
                    If dicKeys.Contains(cynorixColumn.ColumnName) Then
                        Array.Resize(arrKeys, arrKeys.Count + 1)
                        arrKeys(arrKeys.Count - 1) = dicKeys(cynorixColumn.ColumnName)
                    Else
                        Throw New System.ArgumentException("Sökvillkoret saknar värde för nyckel " & cynorixColumn.ColumnName & ".")
                    End If
                Next
            End If
            ' With a Nothing or empty dictionary, or no primary key, the empty array still
            ' reaches Rows.Find, which then throws.
            FindRow = DirectCast(Me.Rows.Find(arrKeys), CYNORIXDataRow)
        Catch ex As Exception
            _logger.ErrorException("Fel vid sökning av datarad med namngivna nycklar.", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Tar bort datarad från datatabell.
    ''' </summary>
    ''' <param name="row">Datarad i CYNORIXDataTable som ska tas bort.</param>
    Public Sub RemoveDataRow(row As System.Data.DataRow)
        ' Remove drops the row at once without a Deleted state, unlike DeleteRow.
        Me.Rows.Remove(row)
    End Sub

    ''' <summary>
    ''' Händelse när datafält i rad i kolumnen ändras.  Kontrollera värde, anropa ev CalcValues()-rutin i dataraden.
    ''' </summary>
    Private Sub CYNORIXDataTable_ColumnChanging(sender As Object, e As System.Data.DataColumnChangeEventArgs) Handles Me.ColumnChanging
        'Testa om händelsen kommer från ett valbart datafält.
        If e.Column.ExtendedProperties.Item(CYNORIXDataColumn.ExtendedPropertyEnum.Selectable) Then
            ' Only columns marked Selectable reach here, and this runs before the value is
            ' stored. CalcValues runs only inside a data set. SetModified is allowed only on
            ' an Unchanged row, hence the state check; it flags the row as edited before the
            ' proposed value lands.
            If DirectCast(e.Row, CYNORIXDataRow).ValidateItem(e.Column.ColumnName, e.ProposedValue, True) Then
                If Not DataSet Is Nothing Then
                    'Testa om datafält uppdaterar värden i övriga datafält
                    DirectCast(e.Row, CYNORIXDataRow).CalcValues(e.Column.ColumnName)
                    If e.Row.RowState = DataRowState.Unchanged Then
                        e.Row.SetModified()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tar bort rad från Datatabell
    ''' </summary>
    Public Sub DeleteRow(drRow As CYNORIXDataRow)
        'Markerar raden som borttagen.
        If Not drRow Is Nothing AndAlso Not Me.Rows Is Nothing Then
            ' Delete removes an Added row at once. Other rows stay, marked Deleted, until
            ' changes are accepted.
            drRow.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Uppdaterar rad i tabell
    ''' </summary>
    Public Sub UpdateRow(drRow As CYNORIXDataRow, dicValues As Collections.Specialized.OrderedDictionary)
        Dim dcColumn As CYNORIXDataColumn
        Dim iLoop As Integer
        Dim bEquals As Boolean
        Dim dNewTime As DateTime
        Dim oProposedValue As Object

        Try
            If Not drRow Is Nothing AndAlso Not dicValues Is Nothing AndAlso dicValues.Count > 0 Then
                For iLoop = 0 To dicValues.Count - 1
                    ' Columns are matched by dictionary key. A name with no column gives
                    ' Nothing and is skipped.
                    dcColumn = Me.Columns.Item(dicValues.Keys(iLoop))
                    If Not dcColumn Is Nothing Then
                        'Spara i värde i fält.
                        oProposedValue = dicValues.Values(iLoop)
                        bEquals = False
                        ' The comparison rule follows the type of the value now in the row,
                        ' not the column type. A DBNull current value falls through to the
                        ' text comparison, where an empty proposed value counts as equal.
                        If CType(drRow, DataRow).Item(dcColumn.ColumnName).GetType.FullName = GetType(DateTime).FullName Then
                            If String.IsNullOrEmpty(dicValues.Values(iLoop)) Then
                                oProposedValue = Nothing
                                bEquals = (drRow.Item(dcColumn.ColumnName) Is Nothing)
                            ElseIf DateTime.TryParse(dicValues.Values(iLoop), dNewTime) Then
                                oProposedValue = dNewTime
                                bEquals = drRow.Item(dcColumn.ColumnName).Equals(oProposedValue)
                            End If
                        ElseIf CType(drRow, DataRow).Item(dcColumn.ColumnName).GetType.FullName = GetType(String).FullName Then
                            bEquals = drRow.Item(dcColumn.ColumnName).Equals(oProposedValue)
                        Else
                            ' Other types compare as text. For example, a stored Long 5 equals
                            ' a proposed "5", so nothing is written.
                            bEquals = (CType(drRow, DataRow).Item(dcColumn.ColumnName).ToString = oProposedValue)
                        End If
                        ' Equal values are skipped, so they raise no events and cause no state
                        ' change.
                        If Not bEquals Then
                            ' Raising ColumnChanging here runs validation before the write,
                            ' and the assignment raises it again. Any error on the column
                            ' blocks the write, including one left from earlier, and the old
                            ' value stays.
                            Me.OnColumnChanging(New DataColumnChangeEventArgs(drRow, dcColumn, oProposedValue))
                            If String.IsNullOrEmpty(drRow.GetColumnError(dcColumn.ColumnName)) Then
                                drRow.Item(dcColumn.ColumnName) = oProposedValue
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel vid uppdatera rad med data.", ex)
            Throw ex
        End Try

    End Sub

End Class
