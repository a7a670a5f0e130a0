''' <summary>
''' Builds a CYNORIXDataColumn for finite-state values. The full constructor passes the caller's
''' name, caption, type, default value, read-only flag, list-of-value flag, ordering, source name
''' and mapping through to the base. It fills the remaining base arguments with fixed values and
''' then sets FiniteState to True. The parameterless constructor only calls the base one and leaves
''' FiniteState as the base class sets it.
''' </summary>
Public Class CYNORIXFiniteStateColumn
    Inherits CYNORIXDataColumn
#Region "Funktioner"
    #Region "Publika funktioner"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sColumnName As String, _
                   ByVal sCaption As String, _
                   ByVal dataType As Type, _
                   Optional ByVal oDefaultValue As Object = 0, _
                   Optional ByVal bReadOnly As Boolean = False, _
                   Optional ByVal bListOfValue As Boolean = True, _
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, _
                   Optional ByVal iSortOrder As UInt32 = 0, _
                   Optional ByVal sSourceName As String = Nothing, _
                   Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        MyBase.New(sColumnName, sCaption, _
                   dataType, _
                   -1, _
                   oDefaultValue, _
                   False, _
                   True, _
                   True, _
                   bReadOnly, _
                   bListOfValue, _
                   eOrderBy, _
                   iSortOrder, _
                   sSourceName, _
                   True, _
                   Nothing, Nothing, _
                   eColumnMapping)

        Me.FiniteState = True
    End Sub
    #End Region 'Publika funktioner
#End Region 'Funktioner
End Class
