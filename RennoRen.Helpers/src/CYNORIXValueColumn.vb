''' <summary>
''' Värdekolumn.
''' </summary>
Public Class CYNORIXValueColumn
    Inherits CYNORIXDataColumn

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Exposes bReadOnly, which the expression column fixes at True instead of letting callers
    ''' choose it.
    ''' </summary>
    Public Sub New(ByVal sColumnName As String, _
                   ByVal sCaption As String, _
                   ByVal dataType As Type, _
                   Optional ByVal iMaxLength As Integer = -1, _
                   Optional ByVal oDefaultValue As Object = Nothing, _
                   Optional ByVal bAllowDBNull As Boolean = True, _
                   Optional ByVal bReadOnly As Boolean = False, _
                   Optional ByVal bListOfValue As Boolean = True, _
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, _
                   Optional ByVal iSortOrder As UInteger = 0UI, _
                   Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' Passes Nothing for the source name, expression and source expression, and False for the
        ' flag between them. No expression arguments ever reach the base constructor, and
        ' bReadOnly fills the slot where CYNORIXExpressionColumn passes True.
        MyBase.New(sColumnName, sCaption, dataType, iMaxLength, oDefaultValue, bAllowDBNull, False, False, bReadOnly, bListOfValue, eOrderBy, iSortOrder, Nothing, False, Nothing, Nothing, eColumnMapping)

    End Sub

End Class
