Partial Public Class CYNORIXDataColumn

#Region "Public Properties"

    ''' <summary>
    ''' Källuttryck för vald anslutningstyp, samma som SourceExpression(bConnectionIsSql).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal bConnectionIsSql As Boolean) As String
        Get
            Return Me.SourceExpression(bConnectionIsSql)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Fullständig konstruktor. Saknat källnamn ersätts av kolumnnamnet, så att genererad SQL
    ''' alltid har ett fältnamn.
    ''' </summary>
    Public Sub New(ByVal sColumnName As String, ByVal sCaption As String, ByVal dataType As System.Type, Optional ByVal iMaxLength As Integer = -1, Optional ByVal oDefaultValue As Object = Nothing,
                   Optional ByVal bAllowDBNull As Boolean = True, Optional ByVal bInsertable As Boolean = True, Optional ByVal bUpdateable As Boolean = True,
                   Optional ByVal bReadOnly As Boolean = False, Optional ByVal bListOfValues As Boolean = True,
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, Optional ByVal iSortOrder As UInteger = 0,
                   Optional ByVal sSourceName As String = Nothing, Optional ByVal bSelectable As Boolean = True,
                   Optional ByVal sExpression As String = Nothing, Optional ByVal sSourceExpression As String = Nothing, Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' Only the name and type go to the base DataColumn constructor; every other argument is
        ' applied by the assignments that follow.
        MyBase.New(sColumnName, dataType)
        Me.Caption = sCaption
        ' The default -1 leaves the length unlimited, as on a plain DataColumn.
        Me.MaxLength = iMaxLength
        Me.SetDefaultValue(oDefaultValue)
        Me.AllowDBNull = bAllowDBNull
        ' Read-only is set before the expression, which makes the column read-only by itself.
        Me.ReadOnly = bReadOnly
        ' A Nothing expression keeps the column a stored value column; a non-empty one makes it
        ' computed.
        Me.Expression = sExpression
        ' Element is the default; the owning table passes Hidden for its row number column, which
        ' keeps it out of XML content, and Attribute for the grouped index column.
        Me.ColumnMapping = eColumnMapping
        Me.Insertable = bInsertable
        Me.Updateable = bUpdateable
        ' The owning table's ColumnChanging handler checks a Selectable extended property to
        ' decide whether a change in this column is validated and recalculated.
        Me.Selectable = bSelectable
        Me.ListOfValues = bListOfValues
        Me.OrderBy = eOrderBy
        Me.SortOrder = iSortOrder
        ' For example, a Nothing or empty sSourceName with the column name Namn gives SourceName
        ' Namn.
        Me.SourceName = If(String.IsNullOrEmpty(sSourceName), sColumnName, sSourceName)
        Me.SourceExpression = sSourceExpression
    End Sub

#End Region

End Class
