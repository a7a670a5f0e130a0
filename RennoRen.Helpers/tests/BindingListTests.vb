Imports System.Windows.Forms
Imports RennoRen.Helpers
Imports Xunit

''' <summary>
''' Shares the non-parallel "Display" collection with the logging tests, since this test builds a
''' WinForms control.
''' </summary>
<Collection("Display")>
Public Class BindingListTests

    ''' <summary>A caller's own list over a numbered dictionary.</summary>
    Private Class RowList
        Inherits CYNORIXBindingList(Of Integer, String)
        ''' <summary>
        ''' Hands the caller's dictionary to the base list, which, as the tests below show, reads
        ''' and writes that same dictionary.
        ''' </summary>
        Public Sub New(dicCollection As Dictionary(Of Integer, String))
            MyBase.New(dicCollection)
        End Sub
    End Class

    <DisplayFact>
    Public Sub NodeTypes_BoundToAComboBox_ShowNamesAndSelectByKey()
        ' Outside a form the control has no BindingContext, so one is set for DataSource to fill
        ' the items.
        Dim combo As New ComboBox() With {.BindingContext = New BindingContext(), .DisplayMember = "Value", .ValueMember = "Key"}
        combo.DataSource = New CYNORIXWinNavigatorNodeType()

        Assert.Equal({"Inget", "Mapp", "Formulär"}, combo.Items.Cast(Of Object)().Select(Function(i) combo.GetItemText(i)))
        ' The Integer value matches a key, and its entry is the third one, index 2.
        combo.SelectedValue = CInt(CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Form)
        Assert.Equal(2, combo.SelectedIndex)
        Assert.Equal("Formulär", combo.Text)
    End Sub

    <Fact>
    Public Sub CreateNumberedList_NumbersFromMinToMax_AndIsEmptyWhenReversed()
        Dim list As New RowList(CYNORIXBindingList.CreateNumberedList(1, 3, "Rad "))

        Assert.Equal({1, 2, 3}, list.Keys.Cast(Of Integer)())
        Assert.Equal({"Rad 1", "Rad 2", "Rad 3"}, list.Values.Cast(Of String)())
        ' CObj picks the indexer that looks up by key; an Integer argument, as in the positional
        ' tests below, reads by position instead.
        Assert.Equal("Rad 2", list(CObj(2)))
        Assert.Empty(CYNORIXBindingList.CreateNumberedList(3, 1, "Rad "))
    End Sub

    <Fact>
    Public Sub Changes_AreIgnoredUntilAllowed()
        Dim data As Dictionary(Of Integer, String) = CYNORIXBindingList.CreateNumberedList(1, 3, "Rad ")
        Dim list As New RowList(data)
        Assert.True(list.IsReadOnly)

        ' With every Allow flag off, each change below is ignored without an exception.
        list.Add(New KeyValuePair(Of Integer, String)(4, "Rad 4"))
        list(CObj(1)) = "Ändrad"
        list.Remove(New KeyValuePair(Of Integer, String)(2, "Rad 2"))
        list.Remove(CObj(3))
        list.Clear()
        list.DataSource = New Dictionary(Of Integer, String)
        Assert.Equal({"Rad 1", "Rad 2", "Rad 3"}, list.Values.Cast(Of String)())
        Assert.Same(data, list.GetData())

        list.AllowNew = True
        list.AllowEdit = True
        list.AllowDelete = True
        Assert.False(list.IsReadOnly)
        list.Add(New KeyValuePair(Of Integer, String)(4, "Rad 4"))
        Assert.Throws(Of ArgumentException)(Sub() list.Add(New KeyValuePair(Of Integer, String)(4, "Igen")))
        list(CObj(1)) = "Ändrad"
        ' Removal by pair matches on the key alone: the value given differs from "Rad 2", yet key
        ' 2 is removed and True is returned.
        Assert.True(list.Remove(New KeyValuePair(Of Integer, String)(2, "annat värde")))
        list.Remove(CObj(3))
        ' The changes land in the caller's dictionary: key 1 edited, keys 2 and 3 removed, key 4
        ' added.
        Assert.Equal({"1=Ändrad", "4=Rad 4"}, data.Select(Function(p) p.Key & "=" & p.Value))
        list.Clear()
        Assert.Equal(0, list.Count)
    End Sub

    <Fact>
    Public Sub Positions_FollowAddsRemovalsAndEdits()
        Dim data As Dictionary(Of Integer, String) = CYNORIXBindingList.CreateNumberedList(1, 3, "Rad ")
        Dim list As New RowList(data) With {.AllowNew = True, .AllowEdit = True, .AllowDelete = True}

        list.Add(New KeyValuePair(Of Integer, String)(4, "Rad 4"))
        Assert.Equal(4, list.KeyOf(3))
        ' Removing position 0 drops key 1 and moves the rest up, so position 0 now holds key 2.
        list.RemoveAt(0)
        Assert.Equal(2, list.KeyOf(0))
        list(0) = "Ändrad"
        Assert.Equal("Ändrad", data(2))
        Assert.Equal("Ändrad", list(0))
    End Sub

    <Fact>
    Public Sub Lookups_ByPair_ByValue_AndByPosition()
        Dim list As New RowList(CYNORIXBindingList.CreateNumberedList(5, 7, "Rad "))

        ' Contains, unlike Remove above, needs both key and value to match.
        Assert.True(list.Contains(New KeyValuePair(Of Integer, String)(6, "Rad 6")))
        Assert.False(list.Contains(New KeyValuePair(Of Integer, String)(6, "Rad 7")))
        Assert.True(list.Exists(New KeyValuePair(Of Integer, String)(6, "Rad 6")))
        ' Exists throws rather than returning False, and its message names the pair as "{key,
        ' value}".
        Dim missing = Assert.Throws(Of ArgumentException)(Function() list.Exists(New KeyValuePair(Of Integer, String)(6, "Rad 7")))
        Assert.Contains("{6, Rad 7}", missing.Message)
        Assert.True(list.ExistsKey(7))
        Assert.Throws(Of ArgumentException)(Function() list.ExistsKey(8))

        Assert.Equal(1, list.IndexOf("Rad 6"))
        Assert.Equal(-1, list.IndexOf("Rad 8"))
        Assert.Equal(7, list.KeyOf(CObj("Rad 7")))
        Assert.Equal(5, list.KeyOf(0))
        Assert.Equal("Rad 7", list(2))
#Disable Warning BC40000
        ' AddNew and Insert are marked obsolete, hence the suppressed warning, and both throw
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() list.AddNew())
        Assert.Throws(Of ArgumentException)(Sub() list.Insert(0, "Rad 4"))
#Enable Warning BC40000
    End Sub

End Class
