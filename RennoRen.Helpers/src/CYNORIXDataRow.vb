Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.ComponentModel
Imports NLog

Public Class CYNORIXDataRow
  Inherits DataRow

#Region "Definitioner"

  Public Enum OrderByEnum As Byte
    None
    Asc
    Desc
  End Enum

#End Region


#Region "Instansvariabler och objekt"
  Private dcFiniteStateColumn As DataColumn = Nothing

#End Region


#Region "Instansvariabler"
  Private _logger As Logger = LogManager.GetCurrentClassLogger()
#End Region


#Region "Deklarationer för event"

  ''' <summary>
  ''' Anger att statuskoden (FiniteState) har ändrats.
  ''' </summary>
  ''' <remarks></remarks>
  Public Event FiniteStateChanged As CYNORIXFiniteStateChangedEventHandler

  ''' <summary>
  ''' Anger att statuskoden (FiniteState) fick ett nytt värde som har angetts som ett fel i vald status.
  ''' </summary>
  ''' <remarks></remarks>
  Public Event FiniteStateError As CYNORIXFiniteStateChangedEventHandler

#End Region


#Region "Konstanter och enum"

  ' Konstanter

  Public Const SQL_MIN_DATE_STR As String = "1753-01-01"
  ''' <summary>
  ''' Fritt val både utifrån SQL-server och Excel 97 -> 2003 sedan tidernas begynnelse : D
  ''' </summary>
  ''' <remarks></remarks>
  Public Const SQL_MIN_DATE As DateTime = #1/1/1753#
  Public Const SQL_MAX_DATE_STR As String = "9999-12-31"
  ''' <summary>
  ''' Det sista nior man kan fila på innan SQL slutar att gå med en exception.
  ''' </summary>
  ''' <remarks></remarks>
  Public Const SQL_MAX_DATE As DateTime = #12/31/9999#

  Public Const COL_CREATED_DATE As String = "CreatedDate"
  Public Const COL_REVISION_DATE As String = "RevisionDate"

  Public Const VAL_ROW_INDEX_NUMBER As String = "RowIndexNumber"
  Public Const EXP_GROUPED_ROW_INDEX As String = "GroupedRowIndex"
#End Region


#Region "Funktioner och subrutiner - Event"

  Private Sub OnFiniteStateChanged(ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)
    If FiniteStateChangedEvent IsNot Nothing Then
      RaiseEvent FiniteStateChanged(eArgs)
    End If
  End Sub

  Private Sub OnFiniteStateError(ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)
    If FiniteStateErrorEvent IsNot Nothing Then
      RaiseEvent FiniteStateError(eArgs)
    End If
  End Sub

#End Region


#Region "Funktioner och subrutiner - Get"

#End Region


#Region "Funktioner och subrutiner - Properties"

  ''' <summary>
  ''' Anger det exemplar av DataColumn som lagrar statusvärdet.
  ''' </summary>
  ''' <value>Aktuell dataColumn.</value>
  ''' <returns>Aktuell dataColumn.</returns>
  ''' <remarks></remarks>
  Private ReadOnly Property FiniteStateColumn() As DataColumn
    Get
      Return dcFiniteStateColumn
    End Get
  End Property

  ''' <summary>
  ''' Anger det värde i databasen som statusfältet anger. På så sätt får man ut SendStarted som enum-värde,
  ''' inte som integer.
  ''' </summary>
  ''' <value>Aktuell <see>StateEnum</see>.</value>
  ''' <returns>Aktuell <see>FiniteState</see>.</returns>
  ''' <remarks>En förändring av statusfältets värde inne i en händelse spärras av kontrollernas asynkrona arbetssätt.</remarks>
  Public Property FiniteState() As CYNORIXFiniteStateChangedEventArgs.FiniteStateEnum
    Get
      Try
        ' Any failure, such as an unset state column or a value that is not an integer, is
        ' caught below and reported as Integer.MinValue instead of throwing.
        Return CType(CType(Me.Item(FiniteStateColumn.ColumnName), Integer),
                     CYNORIXFiniteStateChangedEventArgs.FiniteStateEnum)
      Catch ex As Exception
        Return CType(Integer.MinValue, CYNORIXFiniteStateChangedEventArgs.FiniteStateEnum)
      End Try
    End Get
    Set(ByVal eState As CYNORIXFiniteStateChangedEventArgs.FiniteStateEnum)
      ' Goes through this class's Item setter, so setting the current state again does not mark
      ' the row Modified.
      Me.Item(FiniteStateColumn.ColumnName) = eState
    End Set
  End Property

  ''' <summary>
  ''' Ändrar rad till angivet tillstånd. Anrop görs till OnFiniteStateChanged.
  ''' </summary>
  ''' <param name="eState"></param>
  ''' <param name="eArgs"></param>
  ''' <remarks></remarks>
  Protected Overridable Sub DoSetState(ByVal eState As CYNORIXFiniteStateChangedEventArgs.FiniteStateEnum, ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)
    ' The event fires only on a real change, but Handled is set either way, so asking for the
    ' current state still counts as handled.
    If Me.FiniteState <> eState Then
      Me.FiniteState = eState
      eArgs.StateChanged = True
      Me.OnFiniteStateChanged(eArgs)
    End If
    eArgs.Handled = True
  End Sub

  ''' <summary>
  ''' Sätter status till fel samt anger RowError från <paramref> eArgs.ErrorText</paramref>.
  ''' Anrop görs till OnFiniteStateError.
  ''' </summary>
  ''' <param name="eState">Tillståndet som ska sättas. Kan vara både "ordinarie" tillstånd
  ''' eller ett av övningen anpassat tillstånd.</param>
  ''' <param name="eArgs">FiniteStateChangedEventArgs-objekt som innehåller nuvarande tillstånd
  ''' och begärt tillstånd.</param>
  ''' <remarks>FiniteState-egenskapen kan tilldelas en ny status i beroende av övningens behov.</remarks>
  Protected Overridable Sub DoSetError(ByVal eState As CYNORIXFiniteStateChangedEventArgs.FiniteStateEnum, ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)
    ' Unlike DoSetState, RowError is set and FiniteStateError is raised even when the state is
    ' unchanged.
    If Me.FiniteState <> eState Then
      Me.FiniteState = eState
      eArgs.StateChanged = True
    End If
    Me.RowError = eArgs.ErrorText
    Me.OnFiniteStateError(eArgs)
    eArgs.Handled = True
  End Sub

  Protected Friend Overridable Sub FiniteStateMachine(ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)
    ' STUB-metoden. Ska ställas i arv.
  End Sub

  ''' <summary>
  ''' Funktion som kontrollerar att statusen får ändras och anmäler eventuella fel.
  ''' </summary>
  ''' <param name="eArgs">De argument som händelsehanteraren fick.</param>
  ''' <returns></returns>
  ''' <remarks>Rutinen går bara att anropa från underordnad rad.</remarks>
  Public Function ChangeFiniteState(ByVal eArgs As CYNORIXFiniteStateChangedEventArgs) As Boolean
    Try
      ' The override must call DoSetState or DoSetError, or set Handled itself, for the action
      ' to be accepted.
      FiniteStateMachine(eArgs)

      If Not (eArgs.Handled) Then
        eArgs.ErrorText = "Händelsen " & eArgs.Action.ToString &
          " saknar åtgärd vid status " & Me.FiniteState.ToString &
          " för rader av typen " & Me.GetType().Name & "."
        Throw New ApplicationException(eArgs.ErrorText)
      End If
    Catch ex As Exception
      _logger.ErrorException("Fel vid hantering av status: ", ex)
      ' The error is recorded on the row with its current state, so the state stays as it was
      ' and the exception is rethrown.
      DoSetError(Me.FiniteState, eArgs)
      Throw ex
    End Try

    ' Only reached when Handled is True, so a normal return is always True.
    Return eArgs.Handled
  End Function

  Public Function ChangeFiniteState(ByVal eAction As CYNORIXFiniteStateChangedEventArgs.FiniteStateActionEnum) As Boolean
    Return ChangeFiniteState(New CYNORIXFiniteStateChangedEventArgs(Me, eAction))
  End Function

  ''' <summary>
  ''' Returnerar en radpost för angivet index.
  ''' </summary>
  ''' <param name="iColumnIndex">Index i Dataraden.</param>
  ''' <returns>Aktuell post.</returns>
  ''' <remarks></remarks>
  Default Public Overloads Property Item(ByVal iColumnIndex As Integer) As Object
    Get
      Dim oValue As Object = MyBase.Item(iColumnIndex)
      If IsDBNull(oValue) Then
        oValue = Nothing
      End If
      Return oValue
    End Get
    Set
      ' Nothing, or an empty string assigned where the current value is not a String, becomes
      ' DBNull if the column allows nulls, otherwise the column default. The current value of a
      ' null column is DBNull, not String, so an empty string written there also becomes DBNull.
      If (value Is Nothing) OrElse ((Not (MyBase.Item(iColumnIndex).GetType().FullName =
                                GetType(String).FullName)) AndAlso (TypeOf value Is String) AndAlso (String.IsNullOrEmpty(CStr(value)))) Then
        If Me.Table.Columns(iColumnIndex).AllowDBNull Then
          MyBase.Item(iColumnIndex) = DBNull.Value
        Else
          MyBase.Item(iColumnIndex) = Me.Table.Columns(iColumnIndex).DefaultValue
        End If
      Else
        MyBase.Item(iColumnIndex) = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Hämtar en post ur den aktuella raden definerad av kolumnindex.
  ''' </summary>
  ''' <param name="sColumnName">Namnet på kolumnen som ska hämtas ur databasen.</param>
  ''' <value>Det sätt som kontrollen är inställd på.</value>
  ''' <returns>Det värde som kolumnen har just i den raden.</returns>
  ''' <remarks></remarks>
  Default Public Overloads Property Item(ByVal sColumnName As String) As Object
    Get
      Dim oValue As Object = MyBase.Item(sColumnName)
      If IsDBNull(oValue) Then
        oValue = Nothing
      End If
      Return oValue
    End Get
    Set
      ' Same null and empty-string rule as the index overload, but the write below is skipped
      ' when the result equals what is stored.
      If (value Is Nothing) OrElse ((Not (MyBase.Item(sColumnName).GetType().FullName =
                                GetType(String).FullName)) AndAlso (TypeOf value Is String) AndAlso (String.IsNullOrEmpty(CStr(value)))) Then
        If Me.Table.Columns(sColumnName).AllowDBNull Then
          value = DBNull.Value
        Else
          value = Me.Table.Columns(sColumnName).DefaultValue
        End If
      End If
      ' Writes only when the stored value differs, so assigning an equal value leaves RowState
      ' and the column change events untouched.
      If Not MyBase.Item(sColumnName).Equals(value) Then
        MyBase.Item(sColumnName) = value
      End If
    End Set
  End Property

  Public Overridable Property CreatedDate() As DateTime
    Get
      ' A null date comes back as Nothing, which converts to DateTime.MinValue, not
      ' SQL_MIN_DATE.
      Return CType(Me.Item(COL_CREATED_DATE), DateTime)
    End Get
    Set
      Me.Item(COL_CREATED_DATE) = value
    End Set
  End Property

  ''' <summary>
  ''' Returnerar tiden för senaste förändring.
  ''' </summary>
  ''' <value>Datumet för senaste förändring av innehållet på DataTable för aktuell rad.</value>
  ''' <returns>DateTime</returns>
  ''' <remarks>När värdet på aktuell rad ändras sätts RevisionDate av ReviseDateTime.</remarks>
  Public Overridable Property RevisionDate() As DateTime
    Get
      Return CType(Me.Item(COL_REVISION_DATE), DateTime)
    End Get
    Set
      Me.Item(COL_REVISION_DATE) = value
    End Set
  End Property

  Public Overridable Property RowIndexNumber() As UInt64
    Get
      ' A null index reads as 0.
      Return CType(Me.Item(VAL_ROW_INDEX_NUMBER), UInt64)
    End Get
    Set(ByVal value As ULong)
      Me.Item(VAL_ROW_INDEX_NUMBER) = value
    End Set
  End Property

  Public Overridable Property GroupedRowIndex() As UInt64
    Get
      Return CType(Me.Item(EXP_GROUPED_ROW_INDEX), UInt64)
    End Get
    Set(ByVal value As ULong)
      Me.Item(EXP_GROUPED_ROW_INDEX) = value
    End Set
  End Property

#End Region


#Region "Funktioner - Konstruktorer"

  Public Sub New()
    MyBase.New(Nothing)
  End Sub

  Public Sub New(ByVal rb As DataRowBuilder)
    MyBase.New(rb)
    dcFiniteStateColumn = Me.Table.Columns.OfType(Of CYNORIXFiniteStateColumn)().LastOrDefault()
  End Sub

#End Region


#Region "Funktioner och subrutiner - Övergripande"

  ''' <summary>
  ''' Stubm ska kontrollera att värdet är tillåtet och om så är fallet returnera en 
  ''' sträng som anger att det inte går.
  ''' </summary>
  ''' <param name="sColumnName"></param>
  ''' <param name="oValue"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Overridable Function CheckItem(ByVal sColumnName As String, ByRef oValue As Object) As String
    Dim sErrorMessage As String = ""
    Select Case sColumnName
      Case COL_CREATED_DATE, COL_REVISION_DATE
    End Select
    Return sErrorMessage
  End Function

  ''' <summary>
  ''' Kontrollerar att ett värde som räknas ut eller läggs in är lämpligt.
  ''' </summary>
  ''' <param name="oValue"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Friend Overridable Function ValidateItem(ByVal sColumnName As String,
                                                     ByRef oValue As Object, ByVal bCheckReadOnly As Boolean) _
    As Boolean
    Dim sError As String = ""
    Try
      ' A column that is not an CYNORIXDataColumn makes the cast throw, and the exception message
      ' becomes the column error.
      Dim dcColumn As CYNORIXDataColumn = CType(Me.Table.Columns(sColumnName), CYNORIXDataColumn)
      If (bCheckReadOnly) AndAlso (dcColumn.ReadOnly) Then
        ' Denna gång går det inte att ändra värdet.
        sError = "Värdet får inte ändras."
      ElseIf (IsDBNull(oValue)) OrElse (oValue Is Nothing) Then
        If Not (dcColumn.AllowDBNull) Then
          ' oValue is ByRef, so the caller receives the default in place of the null, and an
          ' error is reported only when that default is null too.
          oValue = dcColumn.DefaultValue
          If (IsDBNull(oValue)) OrElse (oValue Is Nothing) Then
            sError = "Värdet får inte vara NULL."
          End If
        End If
      Else
        If (dcColumn.DataType Is GetType(String)) Then
          If ((Not (dcColumn.AllowDBNull)) AndAlso
              (CStr(oValue).Length < 1)) Then
            sError = "Värdet måste innehålla minst ett tecken."
          ElseIf (dcColumn.MaxLength > -1) AndAlso (CStr(oValue).Length > dcColumn.MaxLength) Then
            sError = "Värdet får bara innehålla " & dcColumn.MaxLength.ToString & " tecken."
          End If
        ElseIf (dcColumn.DataType.FullName = GetType(DateTime).FullName) Then
          ' The parsed value is not used. Parsing only makes text that is not a date throw, and
          ' the exception message becomes the column error.
          Dim dtValue As DateTime = DateTime.Parse(CStr(oValue))
        End If
      End If
      ' CheckItem runs only when the built-in checks passed and the value is not DBNull.
      If (Not (IsDBNull(oValue))) AndAlso (String.IsNullOrEmpty(sError)) Then
        sError = CheckItem(sColumnName, oValue)
      End If

    Catch ex As Exception
      sError = ex.Message
    End Try
    If (String.IsNullOrEmpty(sError)) Then
      ' Nothing rather than an empty string is passed so SetColumnError clears any earlier error
      ' on the column.
      sError = Nothing
    End If
    Me.SetColumnError(sColumnName, sError)
    Return String.IsNullOrEmpty(sError)
  End Function

  ''' <summary>
  ''' De beräknade värdena ska beräknas efter att underliggande lagrade värden har satts.
  ''' </summary>
  ''' <param name="sColumnName">Kolumnnamn för kolumn att kolla upp.</param>
  ''' <remarks></remarks>
  Protected Friend Overridable Sub CalcValues(ByVal sColumnName As String)
    Dim dcColumn As DataColumn = Me.Table.Columns(sColumnName)
    ' Defaults are filled only for writable columns whose default is not DBNull, and only when
    ' the value is null or an empty string. Writing the default raises ColumnChanging, which
    ' calls here again before the value is stored; that nested call does nothing.
    If (Not (bCalcColumnInProgress)) AndAlso
       (dcColumn IsNot Nothing) AndAlso
       (Not (dcColumn.ReadOnly)) AndAlso
       (Not (IsDBNull(dcColumn.DefaultValue))) Then
      Dim oValue As Object = Me.Item(sColumnName)
      If (oValue Is Nothing) OrElse
         ((dcColumn.DataType.Name = GetType(String).Name) AndAlso (String.IsNullOrEmpty(CStr(oValue)))) Then
        bCalcColumnInProgress = True
        Me.Item(sColumnName) = dcColumn.DefaultValue
        bCalcColumnInProgress = False
      End If
    End If
  End Sub

  Dim bCalcColumnInProgress As Boolean = False

  Dim bCalcValuesInProgress As Boolean = False

  Public Sub CalcValues()
    ' Denna rutin ska kunna anrop via Friend-inställningen för att kunna göra 
    ' förebyggande metoder.
    If (Me.Table IsNot Nothing) AndAlso (Not (bCalcValuesInProgress)) Then
      bCalcValuesInProgress = True
      For Each dcColumn As DataColumn In Me.Table.Columns
        ' CBool of a missing property gives False, so only columns explicitly marked Selectable
        ' get defaults.
        If (CBool(dcColumn.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.Selectable))) Then
          Me.CalcValues(dcColumn.ColumnName)
        End If
      Next dcColumn
      ' AcceptChanges commits every pending edit on the row, not only the defaults filled in
      ' here, so RowState becomes Unchanged and original values are overwritten.
      Me.AcceptChanges()
      bCalcValuesInProgress = False
    End If
  End Sub

#End Region


#Region "Funktioner och subrutiner - Barn och föräldrar"

  ''' <summary>
  ''' Ger en lista av underordnade rader.
  ''' </summary>
  ''' <param name="sChildTableName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overloads Function GetChildRows(ByVal sChildTableName As String) As DataRow()
    ' Relations must be named FK_<child table>_<parent table>. For example, child Order of table
    ' Customer gives FK_Order_Customer, and a missing relation returns an empty array.
    Dim sRelationName As String = "FK_" & sChildTableName & "_" & Me.Table.TableName
    Return If(Me.Table.ChildRelations(sRelationName) Is Nothing, New CYNORIXDataRow() {},
      MyBase.GetChildRows(Me.Table.ChildRelations(sRelationName)))
  End Function

  Public Overloads Function GetChildRows(ByVal dtChildTable As DataTable) As DataRow()
    Return If(dtChildTable Is Nothing, New CYNORIXDataRow() {}, Me.GetChildRows(dtChildTable.TableName))
  End Function

  Public Overloads Function GetParentRow(ByVal sParentTableName As String) As DataRow
    ' Here this row's table is the child, so row Order with parent Customer looks up
    ' FK_Order_Customer.
    Dim sRelationName As String = "FK_" & Me.Table.TableName & "_" & sParentTableName
    Return MyBase.GetParentRow(Me.Table.ParentRelations(sRelationName))
  End Function

  Public Overloads Function GetParentRow(ByVal dtParentTable As DataTable) As DataRow
    Return If(dtParentTable Is Nothing, Nothing, Me.GetParentRow(dtParentTable.TableName))
  End Function

  Public Overloads Sub SetParentRow(ByVal drRow As DataRow, ByVal sParentTableName As String)
    Dim sRelationName As String = "FK_" & Me.Table.TableName & "_" & sParentTableName
    MyBase.SetParentRow(drRow, Me.Table.ParentRelations(sRelationName))
  End Sub

#End Region


#Region "Funktioner och subrutiner - Kopiering"

  Public Function NewRowFromRow() As CYNORIXDataRow
    ' Skapa en ny rad med de värden posterna har.
    Dim rMyNewRow As CYNORIXDataRow = Nothing
    If Me.Table IsNot Nothing Then
      ' The new row is not added to the table. The primary key is copied along with the other
      ' writable, non-auto-increment columns, unlike CopyFromRow.
      rMyNewRow = CType(Me.Table.NewRow(), CYNORIXDataRow)
      If rMyNewRow IsNot Nothing Then
        ' Every column must be an CYNORIXDataColumn, or the loop cast throws.
        For Each dcColumn As CYNORIXDataColumn In Me.Table.Columns
          If ((Not (dcColumn.ReadOnly)) AndAlso (Not (dcColumn.AutoIncrement))) Then
            rMyNewRow(dcColumn.ColumnName) = Me(dcColumn.ColumnName)
          End If
        Next dcColumn
      End If
    End If
    Return rMyNewRow
  End Function

  Public Function PrimaryKeyValues() As Object()
    Dim oaPrimaryKeyValues As Object() = {}
    ' Values follow the order of Table.PrimaryKey, with nulls as Nothing. A key on (A, B) gives
    ' {A, B}, and a table without a key gives an empty array.
    For Each dcColumn As CYNORIXDataColumn In Me.Table.PrimaryKey
      ReDim Preserve oaPrimaryKeyValues(oaPrimaryKeyValues.Length)
      oaPrimaryKeyValues(oaPrimaryKeyValues.Length - 1) = Me(dcColumn.ColumnName)
    Next dcColumn
    Return oaPrimaryKeyValues
  End Function

  Public Function Contains(ByVal sColumnName As String) As Boolean
    Dim bContains As Boolean = False
    ' Any exception, for example when the row has no table, gives False.
    Try
      If (Not ((String.IsNullOrEmpty(sColumnName))) AndAlso
          ((Me.Table.Columns(sColumnName) IsNot Nothing))) Then
        bContains = True
      End If
    Catch ex As Exception

    End Try

    Return bContains
  End Function

  Public Sub CopyFromRow(ByVal drRow As CYNORIXDataRow, Optional ByVal bCopyNullValues As Boolean = False)
    ' Kopierar värden till rad av samma tabelltyp.
    If (Me.Table IsNot Nothing) AndAlso (drRow IsNot Nothing) Then
      For Each dcColumn As CYNORIXDataColumn In Me.Table.Columns
        ' The primary key, read-only and auto-increment columns are never overwritten. Columns
        ' are matched by name, so the source row may come from another table.
        If Not dcColumn.ReadOnly AndAlso Not dcColumn.AutoIncrement AndAlso
           Not dcColumn.IsPrimaryKey() Then
          If drRow.Contains(dcColumn.ColumnName) Then
            ' Source nulls overwrite values only when bCopyNullValues is True.
            If ((bCopyNullValues) OrElse (drRow.Item(dcColumn.ColumnName) IsNot Nothing)) Then
              ' Om det är ändring så läggs värdet in.
              If Not Object.Equals(Me.Item(dcColumn.ColumnName), drRow.Item(dcColumn.ColumnName)) Then
                Me.Item(dcColumn.ColumnName) = drRow.Item(dcColumn.ColumnName)
              End If
            End If
          End If
        End If
      Next
    End If
  End Sub

#End Region


#Region "Funktioner och subrutiner - Hantera Dataveckning Senaste ändringen"


  ''' <summary>
  ''' Uppdaterar datumvärdena för de states som används.
  ''' </summary>
  ''' <param name="dtCurrent">Tidsangivelsen då den aktuella raden används.</param>
  ''' <remarks></remarks>
  Protected Friend Sub UpdateDateTime(Optional ByVal dtCurrent As DateTime = SQL_MIN_DATE)
    ' Any time on or before 1753-01-01, including the default argument, is replaced by the
    ' current local time.
    If (dtCurrent <= SQL_MIN_DATE) Then
      dtCurrent = DateTime.Now
    End If

    ' Added rows get both dates. Modified rows keep an existing created date and always get a
    ' new revision date. Rows in other states are not touched.
    If Me.RowState = DataRowState.Added Then
      ' Each write has its own Try and uses MyBase.Item, so a table without one of these columns
      ' still gets the other date.
      Try
        MyBase.Item(COL_CREATED_DATE) = dtCurrent
      Catch ex As Exception
      End Try
      Try
        MyBase.Item(COL_REVISION_DATE) = dtCurrent
      Catch ex As Exception
      End Try
    ElseIf Me.RowState = DataRowState.Modified Then
      Try
        If IsDBNull(MyBase.Item(COL_CREATED_DATE)) Then
          MyBase.Item(COL_CREATED_DATE) = dtCurrent
        End If
      Catch ex As Exception
      End Try
      Try
        MyBase.Item(COL_REVISION_DATE) = dtCurrent
      Catch ex As Exception
      End Try
    End If
  End Sub

#End Region

End Class
