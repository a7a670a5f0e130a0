''' <summary>
''' Two subclasses of CYNORIXDataColumn preset a column as a counter. CYNORIXAutoIncrementColumn
''' passes its seed and step straight to DataColumn's AutoIncrementSeed and AutoIncrementStep.
''' CYNORIXAutoIdentityColumn keeps its seed and step only as extended properties and lets the
''' in-memory counter run downward from -1. Both call the shared base constructor first, then set
''' IsIncrement or IsIdentity, and switch AutoIncrement on last.
''' </summary>
Public Class CYNORIXAutoIncrementColumn
    Inherits CYNORIXDataColumn

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sColumnName As String, ByVal sCaption As String, ByVal dataType As System.Type, _
                   Optional ByVal lAutoIncrementSeed As Long = 1, Optional ByVal iAutoIncrementStep As Integer = 1, _
                   Optional ByVal bReadOnly As Boolean = False, Optional ByVal bListOfValue As Boolean = True, _
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, Optional ByVal iSortOrder As UInteger = 0, _
                   Optional ByVal sSourceName As String = Nothing, _
                   Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' The positions the base class's other overloads fill from bAllowDBNull, bInsertable and
        ' bUpdateable receive False, True and False. No expression is passed, because DataColumn
        ' rejects AutoIncrement on a computed column.
        MyBase.New(sColumnName, sCaption, dataType, -1, Nothing, False, True, False, _
                   bReadOnly, bListOfValue, eOrderBy, iSortOrder, sSourceName, True, Nothing, Nothing, eColumnMapping)
        Me.AutoIncrementSeed = lAutoIncrementSeed
        Me.AutoIncrementStep = CLng(iAutoIncrementStep)
        Me.IsIncrement = True
        ' DataColumn coerces a non-integral DataType to Int32 here. With seed 10 and step 5, new
        ' rows get 10, 15, 20.
        Me.AutoIncrement = True
    End Sub

End Class

Public Class CYNORIXAutoIdentityColumn
    Inherits CYNORIXDataColumn

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sColumnName As String, ByVal sCaption As String, ByVal dataType As System.Type, _
                   Optional ByVal lIdentitySeed As Long = 1, Optional ByVal iIdentityStep As Integer = 1, _
                   Optional ByVal bReadOnly As Boolean = False, Optional ByVal bListOfValue As Boolean = True, _
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, Optional ByVal iSortOrder As UInteger = 0, _
                   Optional ByVal sSourceName As String = Nothing, _
                   Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' Same argument pattern as the increment column, except the bInsertable position is also
        ' False.
        MyBase.New(sColumnName, sCaption, dataType, -1, Nothing, False, False, False, bReadOnly, bListOfValue, eOrderBy, iSortOrder, sSourceName, True, Nothing, Nothing, eColumnMapping)
        Me.IdentitySeed = lIdentitySeed
        Me.IdentityStep = iIdentityStep
        ' Rows created in memory get -1, -2, -3 from DataColumn's counter, while the identity seed
        ' and step above only sit in ExtendedProperties.
        Me.AutoIncrementSeed = -1
        Me.AutoIncrementStep = -1
        Me.IsIdentity = True
        Me.AutoIncrement = True
    End Sub

End Class
