''' <summary>
''' Uttryckskolumn.
''' </summary>
Public Class CYNORIXExpressionColumn
    Inherits CYNORIXDataColumn

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Unlike CYNORIXValueColumn, this constructor offers no read-only option; callers choose the
    ''' source name, the expression and the source expression instead.
    ''' </summary>
    Public Sub New(ByVal sColumnName As String, _
                   ByVal sCaption As String, _
                   ByVal dataType As Type, _
                   Optional ByVal iMaxLength As Integer = -1, _
                   Optional ByVal oDefaultValue As Object = Nothing, _
                   Optional ByVal bAllowDBNull As Boolean = True, _
                   Optional ByVal bListOfValues As Boolean = True, _
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, _
                   Optional ByVal iSortOrder As UInteger = 0UI, _
                   Optional ByVal sSourceName As String = Nothing, _
                   Optional ByVal sExpression As String = Nothing, _
                   Optional ByVal sSourceExpression As String = Nothing, _
                   Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' The three flags after bAllowDBNull are fixed at False, False, True. The flag after
        ' sSourceName is derived from sSourceExpression: Nothing or "" gives False, while any
        ' non-empty text such as "A+B" gives True.
        MyBase.New(sColumnName, sCaption, dataType, iMaxLength, oDefaultValue, bAllowDBNull, False, False, True, bListOfValues, eOrderBy, iSortOrder, sSourceName, Not String.IsNullOrEmpty(sSourceExpression), sExpression, sSourceExpression, eColumnMapping)

    End Sub

End Class
