Option Strict On
Option Explicit On
Option Infer On


''' <summary>
''' Argumentdatastruktur för händelsen FiniteStateChanged.
''' </summary>
''' <remarks></remarks>
Public Class CYNORIXFiniteStateChangedEventArgs
  Inherits EventArgs

#Region "Objektvariabler - Konstanter"

  ''' <summary>
  ''' Alla tillåtna ändringar av StateEnum. Detta gör att flödet styrs av enum.
  ''' </summary>
  ''' <remarks></remarks>
  Private Property dicFiniteStateActions As New Dictionary(Of FiniteStateEnum, FiniteStateActionEnum()) From {{FiniteStateEnum.Created, {FiniteStateActionEnum.None}}}
#End Region


#Region "Objektvariabler - Properties"

  ''' <summary>
  ''' Åtgärden som ligger till grund för ändringen.
  ''' </summary>
  ''' <value>Ett värde av typen FiniteStateActionEnum.</value>
  ''' <returns>Detta värde ger Get för.</returns>
  ''' <remarks></remarks>
  Public Property Action As FiniteStateActionEnum = FiniteStateActionEnum.None

  ''' <summary>
  ''' Texten som beskriver de fel som inträffade vid en felaktig statusövergång.
  ''' </summary>
  ''' <value>Indikerar feltexten.</value>
  ''' <returns>Sträng</returns>
  ''' <remarks>Vid övergång till status Error ska denna fyllas i.</remarks>
  Public Overloads Property ErrorText As String = ""

  ''' <summary>
  ''' Indikerar om FiniteStateChanged har hanterat händelsen.
  ''' </summary>
  ''' <value>Indikerar ifall händelsen har hanterats eller inte.</value>
  ''' <returns>Boolean</returns>
  ''' <remarks>Vid False kastas ett exception. Detta fel ska då alltid undvikas.</remarks>
  Public Overloads Property Handled As Boolean = False

  ''' <summary>
  ''' Raden som statusändringen gäller.
  ''' </summary>
  ''' <value><see>CYNORIXDataRow</see>Den rad som statusändringen gäller.</value>
  ''' <returns><see>CYNORIXDataRow</see>Den rad som statusändringen gäller.</returns>
  ''' <remarks>En förändring av statusfältets värde inne i en händelse spärras av kontrollernas asynkrona arbetssätt.</remarks>
  Public Overloads Property Row As CYNORIXDataRow = Nothing

  ''' <summary>
  ''' Indikerar om förändring av <see>FiniteState</see> har skett.
  ''' </summary>
  ''' <value><see>True</see> vid ändrat värde.</value>
  ''' <returns>Boolean</returns>
  ''' <remarks></remarks>
  Public Property StateChanged As Boolean = False

  ''' <summary>
  ''' Det nuvarande värdet för  <see>FiniteState</see>.
  ''' </summary>
  ''' <value>Aktuell <see>StateEnum</see>.</value>
  ''' <returns>Aktuell <see>FiniteState</see>.</returns>
  ''' <remarks></remarks>
  Public ReadOnly Property FiniteState() As FiniteStateEnum
    Get
      ' Without a row there is no state to read, so Integer.MinValue is returned as a marker
      ' that matches no defined state, the same value CYNORIXDataRow.FiniteState gives when reading
      ' fails.
      If Row IsNot Nothing Then
        Return Row.FiniteState
      Else
        Return CType(Integer.MinValue, FiniteStateEnum)
      End If
    End Get
  End Property

  ''' <summary>
  ''' This returns the same dictionary instance, not a copy, so entries a caller adds or removes
  ''' change the allowed transitions seen through this object.
  ''' </summary>
  Public ReadOnly Property FiniteStateActions() As Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())
    Get
      Return dicFiniteStateActions
    End Get
  End Property

#End Region


#Region "Funktioner - Konstruktorer"

  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' drRow must be an CYNORIXDataRow or Nothing, otherwise the cast throws InvalidCastException
  ''' before Row is set.
  ''' </summary>
  Public Sub New(ByVal drRow As DataRow, ByVal eAction As FiniteStateActionEnum, Optional ByVal sErrorText As String = "")
    MyBase.New()
    Action = eAction
    ErrorText = sErrorText
    Row = CType(drRow, CYNORIXDataRow)
  End Sub

#End Region


#Region "Enums"

  ''' <summary>
  ''' Gör det möjligt att styra rader via tillstånd (FiniteState).
  ''' </summary>
  ''' <remarks></remarks>
  Public Enum FiniteStateEnum
    ''' <summary>
    ''' States are stored as integers in the row's state column and read back by casting, so
    ''' existing members must keep their numbers or stored rows change meaning.
    ''' </summary>
    Created = 0
  End Enum

  ''' <summary>
  ''' Anger vilken åtgärd som ledde till ändring av FiniteStateEnum.
  ''' </summary>
  ''' <remarks></remarks>
  Public Enum FiniteStateActionEnum
    ''' <summary>
    ''' Appears in error text through ToString, so renaming a member changes the messages that are
    ''' written.
    ''' </summary>
    None
  End Enum

#End Region


#Region "Funktioner, subrutiner och events - Onxxxx"

#End Region

End Class
