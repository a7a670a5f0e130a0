Imports System.Data
Imports System.IO
Imports System.Xml.Linq
Imports RennoRen.Helpers
Imports Xunit

Public Class NavigatorTests

    ''' <summary>
    ''' Builds a small tree: Register at the top under parent 0, Kunder and Inställningar under it,
    ''' and Skrivare under Inställningar.
    ''' </summary>
    Private Shared Function NewMenu() As CYNORIXWinNavigatorDataSet
        Dim ds As New CYNORIXWinNavigatorDataSet()
        Dim nav As CYNORIXWinNavigatorDataTable = ds.CYNORIXWinNavigator
        ' The first argument is the id and the last the parent id; the fourth comes back as
        ' FormDesc.
        nav.AddRow(1, "Register", Nothing, Nothing, CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Folder, 0)
        nav.AddRow(2, "Kunder", "frmKund", "Kundregister", CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Form, 1)
        nav.AddRow(3, "Inställningar", Nothing, Nothing, CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Folder, 1)
        nav.AddRow(4, "Skrivare", "frmSkrivare", Nothing, CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Form, 3)
        Return ds
    End Function

    <Fact>
    Public Sub DataSet_NestsEachNodeUnderItsParent_InRowsAndXml()
        Dim ds As CYNORIXWinNavigatorDataSet = NewMenu()
        Dim nav As CYNORIXWinNavigatorDataTable = ds.CYNORIXWinNavigator
        ' Single asserts that the set holds exactly one relation, the one from a node to its
        ' children.
        Dim relation As DataRelation = ds.Relations.Cast(Of DataRelation)().Single()

        Assert.IsType(Of CYNORIXWinNavigatorDataSetTableAdapters.CYNORIXWinNavigatorTableAdapter)(nav.TableAdapter)
        ' Node 1's children come back in the order they were added.
        Assert.Equal({2L, 3L}, nav.FindRow(1).GetChildRows(relation).Cast(Of CYNORIXWinNavigatorDataRow)().Select(Function(r) r.NavigatorID))
        Assert.Equal(CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Form, nav.FindRow(4).NodeType)

        Dim xml As XDocument = XDocument.Parse(ds.GetXml())
        Dim ns As XNamespace = xml.Root.Name.Namespace
        ' Finds the node's element, then walks up through its enclosing CYNORIXWinNavigator
        ' elements and joins their labels root first; this works only because children are nested
        ' inside parents.
        Dim path As Func(Of String, String) =
            Function(id) String.Join("/", xml.Descendants(ns + "NavigatorID").Single(Function(e) e.Value = id).Parent.AncestorsAndSelf(ns + "CYNORIXWinNavigator").Select(Function(e) e.Element(ns + "LabelName").Value).Reverse())
        Assert.Equal("Register/Inställningar/Skrivare", path("4"))
        Assert.Equal("Register/Kunder", path("2"))

        Dim copy As New CYNORIXWinNavigatorDataSet()
        ' Reading the XML back into a new set restores the parent id and the description.
        copy.ReadXml(New StringReader(ds.GetXml()))
        Assert.Equal(3L, copy.CYNORIXWinNavigator.FindRow(4).NavigatorParentID)
        Assert.Equal("Kundregister", copy.CYNORIXWinNavigator.FindRow(2).FormDesc)
    End Sub

    <Fact>
    Public Sub NavigatorId_BelowOne_IsMarked()
        Dim nav As CYNORIXWinNavigatorDataTable = NewMenu().CYNORIXWinNavigator
        Dim zero As CYNORIXWinNavigatorDataRow = nav.AddRow(0, "Noll", Nothing, Nothing, CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Form, 0)
        ' An id below 1 is still added but gets this column error; a valid row's error is an empty
        ' string, and an unknown id finds Nothing.
        Assert.Equal("Värdet måste vara större än 0", zero.GetColumnError(nav.NavigatorIDColumn))
        Assert.Equal("", nav.FindRow(2).GetColumnError(nav.NavigatorIDColumn))
        Assert.Null(nav.FindRow(99))
    End Sub

End Class
