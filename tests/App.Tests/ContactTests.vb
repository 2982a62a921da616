' Drives the contact features of the opened project through its global Forms, Tables, DataTables
' and Functions, and checks both the in-memory rows and what the database stores. Each test builds
' its own nodes with AddNode, which saves at once so that Stored can read them back over SQL.
' ReopenNavigation must run after nodes are added so the tree shows them. WinForms events are
' fired with Raise, or by setting properties on the BaseControl. Shared global state is why the
' assembly turns off parallel test runs.
Imports SWF = System.Windows.Forms

''' <summary>The contact tree, the windows 通讯录管理 and 通讯录搜索, and the table events of 通讯录.</summary>
Public Class ContactTests
    Public Sub New()
        ' xUnit builds a new instance for every test, so the project is opened before each one.
        TestProject.Open()
    End Sub

    ''' <summary>Stores a node of 通讯录 under a parent and returns its 节点编号.</summary>
    Private Shared Function AddNode(parentId As Integer, name As String, type As String, index As Integer) As Integer
        ' The new node takes whatever id this project function returns, and that id is handed back
        ' so the test can look the node up in the tree or over SQL.
        Dim id As Integer = Functions.Execute("计算最大节点编号")
        Dim r = Tables("通讯录").AddNew()
        r("节点编号") = id
        r("父节点编号") = parentId
        r("节点名称") = name
        r("节点类型") = type
        r("节点索引") = index
        ' The pinyin column is what the search window filters on; without it the "oynn" search
        ' below finds nothing.
        r("节点名称拼音") = ChinesFunctions.GetPY(name, True)
        ' Saving at once puts the row in the database, where Stored and the rebuilt tree can see
        ' it.
        r.Save()
        Return id
    End Function

    Private Shared Function Tree() As WinForm.TreeView
        Return Forms("系统导航窗口").Controls("通讯录树")
    End Function

    ''' <summary>Closes and opens the navigation window, which fills the tree again.</summary>
    Private Shared Sub ReopenNavigation()
        Forms("系统导航窗口").Close()
        Forms("系统导航窗口").Open()
    End Sub

    Private Shared Function ContactWindow() As WinForm.Form
        Forms("通讯录管理").Open()
        Return Forms("通讯录管理")
    End Function

    Private Shared Function Stored(sql As String) As Object
        ' This reads the stored value through the named connection, not the in-memory row, so
        ' unsaved edits are not seen. Integer columns come back as Long, hence the 1L and 0L in
        ' the asserts.
        Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = sql}
        Return cmd.ExecuteScalar()
    End Function

    ''' <summary>Raises a protected event method of a WinForms control, as the mouse or keyboard does.</summary>
    Private Shared Sub Raise(c As Object, method As String, args As EventArgs)
        ' Reflection looks for a non-public instance method taking exactly the runtime type of
        ' args. If none is found, GetMethod returns Nothing and Invoke throws.
        c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(c, {args})
    End Sub

    <Fact>
    Sub TheTreeOpensWithTheStoredContacts()
        ' Parent 1 puts the folder directly under the root node, which the lookup in root.Nodes
        ' below relies on. Type "0" is used for nodes that get children and "1" for leaves.
        Dim folder = AddNode(1, "开启测试组", "0", 0)
        AddNode(folder, "开启测试人", "1", 0)
        ReopenNavigation()
        Dim root = Tree().Nodes(0)
        Assert.Equal("通讯录", root.Text)
        ' A tree node's Name holds the 节点编号 as text, and its Text holds the 节点名称.
        Dim node = root.Nodes.First(Function(n) n.Name = CStr(folder))
        Assert.Equal("开启测试组", node.Text)
        Assert.True(root.Expanded)
    End Sub

    <Fact>
    Sub FindingTheParentsExpandsTheTreeToADeepContact()
        Dim outer = AddNode(1, "外层组", "0", 0)
        Dim inner = AddNode(outer, "内层组", "0", 0)
        Dim contact = AddNode(inner, "深层联系人", "1", 0)
        ReopenNavigation()
        ' The two calls must run in this order: the first finds the parents of the contact, and
        ' the second expands them and selects it.
        Functions.Execute("递归查找父节点", contact)
        Functions.Execute("展开通讯录节点")
        Dim selected = Tree().SelectedNode
        Assert.Equal(CStr(contact), selected.Name)
        ' Root is level 0, so root → outer → inner → contact puts the contact at level 3.
        Assert.Equal(3, selected.Level)
        Assert.Equal(CStr(inner), selected.ParentNode.Name)
        Assert.True(selected.ParentNode.Expanded)
    End Sub

    <Fact>
    Sub MovingAContactUpRewritesTheSiblingIndexesAndSaves()
        Dim folder = AddNode(1, "排序组", "0", 0)
        Dim a = AddNode(folder, "甲", "1", 0)
        Dim b = AddNode(folder, "乙", "1", 1)
        Dim c = AddNode(folder, "丙", "1", 2)
        ReopenNavigation()
        Functions.Execute("递归查找父节点", c)
        Functions.Execute("展开通讯录节点")
        ' With 甲 0, 乙 1 and 丙 2 and 丙 selected, moving up swaps 丙 and 乙. The result is 丙 1 and 乙
        ' 2, while 甲 keeps 0, and the tree shows 丙 second.
        ContactWindow().Controls("Btn_上移").PerformClick()
        Assert.Equal(1L, Stored("Select [节点索引] From {通讯录} Where [节点编号] = " & c))
        Assert.Equal(2L, Stored("Select [节点索引] From {通讯录} Where [节点编号] = " & b))
        Assert.Equal(0L, Stored("Select [节点索引] From {通讯录} Where [节点编号] = " & a))
        Assert.Equal(CStr(c), Tree().SelectedNode.ParentNode.Nodes(1).Name)
    End Sub

    <Fact>
    Sub DoubleClickingARowOpensItsNode()
        Dim folder = AddNode(1, "双击组", "0", 0)
        Dim contact = AddNode(folder, "双击联系人", "1", 0)
        ReopenNavigation()
        Dim t = Tables("通讯录")
        ' FindRow maps the stored row to its index in the Table, so Position makes it the current
        ' row. The double-click is then raised on column 0 of that row.
        t.Position = t.FindRow(DataTables("通讯录").Find("[节点编号] = " & contact))
        Raise(t.Grid, "OnCellDoubleClick", New SWF.DataGridViewCellEventArgs(0, t.Position))
        Assert.Equal(CStr(contact), Tree().SelectedNode.Name)
    End Sub

    <Fact>
    Sub TypingChineseOrPinyinInitialsFiltersTheProvinces()
        Dim combo As WinForm.ComboBox = ContactWindow().Controls("Comb_家庭地址省")
        ' A Chinese character and the pinyin initials "gd" both narrow the list to the one
        ' province.
        combo.Text = "广"
        Assert.Equal("广东省", combo.ComboList)
        combo.Text = "gd"
        Assert.Equal("广东省", combo.ComboList)
        ' Text containing a quote mark must give an empty list, for both the home and the company
        ' province boxes.
        combo.Text = "j's"
        Assert.Equal("", combo.ComboList)
        combo.Text = ""
        Dim company As WinForm.ComboBox = ContactWindow().Controls("Comb_公司地址省")
        company.Text = "广'"
        Assert.Equal("", company.ComboList)
        company.Text = ""
    End Sub

    <Fact>
    Sub ChoosingAProvinceInTheOpenListKeepsItAndNarrowsTheList()
        Dim f = ContactWindow()
        Dim combo As WinForm.ComboBox = f.Controls("Comb_家庭地址省")
        ' The underlying WinForms box is used so the test can set SelectedIndex while the list is
        ' open, as a mouse click does.
        Dim box As SWF.ComboBox = combo.BaseControl
        ' The same province on a second row, after the box showed it for the first.
        For Each i In {1, 2}
            ' Each pass adds a fresh row, so the second pass checks a new row after the box
            ' already showed 江苏省 for the first.
            Tables("通讯录").AddNew()
            combo.OpenDropDown()
            SWF.Application.DoEvents()
            ' A click on a row of the open list selects it while the list is still open.
            box.SelectedIndex = Array.IndexOf(combo.ComboList.Split("|"c), "江苏省")
            SWF.Application.DoEvents()
            box.DroppedDown = False
            Assert.Equal("江苏省", combo.Value)
            Assert.Equal("江苏省", combo.ComboList)
            Assert.Equal("江苏省", Tables("通讯录").Current("家庭地址省"))
        Next
        ' Both new rows were never saved, so rejecting changes removes them.
        DataTables("通讯录").RejectChanges()
    End Sub

    <Fact>
    Sub ChoosingACityFillsAnEmptyPostcode()
        Dim f = ContactWindow()
        Tables("通讯录").AddNew()
        f.Controls("Comb_公司地址省").Text = "广东省"
        Dim city As WinForm.ComboBox = f.Controls("Comb_公司地址市")
        ' The city list is filled only when the drop-down opens, so OnDropDown is raised before a
        ' city is chosen.
        Raise(city.BaseControl, "OnDropDown", EventArgs.Empty)
        Assert.Equal("广州市|深圳市", city.ComboList)
        ' Index 1 of "广州市|深圳市" is 深圳市, whose postcode 518000 must reach both the text box and the
        ' new row's empty column.
        city.SelectedIndex = 1
        Assert.Equal("518000", f.Controls("Txt_公司邮政编码").Value)
        Assert.Equal("518000", Tables("通讯录").Current("公司邮政编码"))
        Tables("通讯录").Current.Delete()
        DataTables("通讯录").Save()
    End Sub

    <Fact>
    Sub ChoosingACompanyCopiesItsColumns()
        Dim f = ContactWindow()
        Dim row = Tables("通讯录").AddNew()
        f.Controls("Tbl_通讯录表").Select()
        Dim company As WinForm.ComboBox = f.Controls("Comb_单位")
        Raise(company.BaseControl, "OnDropDown", EventArgs.Empty)
        ' The second company in the list is chosen. Its name, phone and city are then expected on
        ' the current row.
        company.SelectedIndex = 1
        Assert.Equal("江南贸易有限公司", row("单位名"))
        Assert.Equal("0512-87654321", row("公司电话"))
        Assert.Equal("苏州市", row("公司地址市"))
        ' The combined column is recomputed from the DataRow, and each copied value is expected in
        ' it after a space.
        Functions.Execute("计算全部字段内容", row.DataRow)
        Assert.Contains(" 江南贸易有限公司", row("全部字段内容"))
        Assert.Contains(" 0512-87654321", row("全部字段内容"))
        row.Delete()
        DataTables("通讯录").Save()
    End Sub

    <Fact>
    Sub ABirthdayGoesFromSolarToLunarAndBack()
        Dim f = ContactWindow()
        Dim row = Tables("通讯录").AddNew()
        Dim solar As SWF.DateTimePicker = f.Controls("阳历生日日期控件").BaseControl
        Dim lunar As SWF.DateTimePicker = f.Controls("农历生日日期控件").BaseControl
        ' 2023-04-05 is the 15th of the leap second month of the lunar year 2023.
        solar.Value = #4/5/2023#
        Assert.Equal(#2/15/2023#, row("农历生日"))
        ' The leap-month box is checked first so that the lunar date below is read as a day in the
        ' leap month.
        f.Controls("ChkBox_闰月").Checked = True
        lunar.Value = #2/16/2023#
        ' The 16th of that leap month is one day after the first pair, so the solar date becomes
        ' 2023-04-06.
        Assert.Equal(#4/6/2023#, row("阳历生日"))
        ' 2001-03-24 is the 30th of the second lunar month, a day that no calendar February has.
        solar.Value = #3/24/2001#
        Assert.Equal(#3/24/2001#, row("阳历生日"))
        Assert.Null(row("农历生日"))
        row.Delete()
        DataTables("通讯录").Save()
    End Sub

    <Fact>
    Sub EditingAContactEnablesTheSaveButtons()
        ' Closing first makes the window open fresh, with nothing edited and the save button
        ' disabled.
        Forms("通讯录管理").Close()
        Dim f = ContactWindow()
        Assert.False(f.Controls("Btn_保存").Enabled)
        Tables("通讯录").Position = 0
        f.Controls("Txt_QQ号码").Value = "12345"
        ' One edit must enable every save and cancel button of all four sections, not just the
        ' section that holds the field.
        For Each name In {"Btn_保存", "Btn_取消", "Btn_个人信息保存", "Btn_个人信息取消", "Btn_公司信息保存", "Btn_公司信息取消", "Btn_其他信息保存", "Btn_其他信息取消"}
            Assert.True(f.Controls(name).Enabled, name)
        Next
        DataTables("通讯录").RejectChanges()
    End Sub

    <Fact>
    Sub CopyingAndDeletingAFolderTakesItsWholeSubtree()
        Dim folder = AddNode(1, "复制源", "0", 0)
        Dim inner = AddNode(folder, "复制子组", "0", 0)
        AddNode(inner, "复制联系人", "1", 0)
        Dim target = AddNode(1, "复制目标", "0", 1)
        ReopenNavigation()
        Dim targetNode = Tree().AllNodes.First(Function(n) n.Name = CStr(target))
        ' The copy gets new ids under target, and its tree nodes go under targetNode.
        Functions.Execute("复制子类子节点", folder, target, targetNode)
        ' Saving is needed before the SQL checks, which read only stored rows.
        DataTables("通讯录").Save()
        ' Target has no other children, so the scalar is the id of the copied 复制子组.
        Dim innerCopy = CInt(Stored("Select [节点编号] From {通讯录} Where [父节点编号] = " & target))
        Assert.Equal("复制子组", Stored("Select [节点名称] From {通讯录} Where [节点编号] = " & innerCopy))
        Assert.Equal("复制联系人", Stored("Select [节点名称] From {通讯录} Where [父节点编号] = " & innerCopy))
        Assert.Equal(CStr(innerCopy), targetNode.Nodes(0).Name)

        Functions.Execute("删除子节点", targetNode, DataTables("通讯录"))
        ' The count covers the target, the copied subfolder and its child, so the delete must
        ' reach stored rows at every depth.
        Assert.Equal(0L, Stored("Select Count(*) From {通讯录} Where [节点编号] In (" & target & "," & innerCopy & ") Or [父节点编号] = " & innerCopy))
        Assert.DoesNotContain(Tree().AllNodes, Function(n) n.Name = CStr(target))
    End Sub

    <Fact>
    Sub TheSearchFiltersByPinyinAndEmptiesOnEmptyText()
        AddNode(1, "欧阳娜娜", "1", 0)
        Forms("通讯录搜索").Open()
        Dim box As WinForm.TextBox = Forms("通讯录搜索").Controls("Txt_姓名拼音筛选")
        Assert.True(TestProject.Reachable(box.BaseControl))
        ' "oynn" is the first letters of the pinyin of each of the four characters of the name
        ' added above.
        box.Text = "oynn"
        Assert.Equal(1, DataTables("通讯录搜索_搜索结果表").DataRows.Count)
        Assert.Equal("欧阳娜娜", Tables("通讯录搜索_搜索结果表").Rows(0)("节点名称"))
        box.Text = ""
        Assert.Equal(0, DataTables("通讯录搜索_搜索结果表").DataRows.Count)
    End Sub

    <Fact>
    Sub SavingStoresTheEditedContactAndCancelRejectsIt()
        Dim folder = AddNode(1, "保存组", "0", 0)
        Dim contact = AddNode(folder, "保存联系人", "1", 0)
        Dim f = ContactWindow()
        Dim t = Tables("通讯录")
        t.Position = t.FindRow(DataTables("通讯录").Find("[节点编号] = " & contact))
        f.Controls("Txt_QQ号码").Value = "10001"
        ' The section's save button stores the whole row, and afterwards every save and cancel
        ' button is disabled again.
        f.Controls("Btn_个人信息保存").PerformClick()
        Assert.Equal("10001", Stored("Select [QQ号码] From {通讯录} Where [节点编号] = " & contact))
        Assert.False(f.Controls("Btn_保存").Enabled)
        Assert.False(f.Controls("Btn_其他信息取消").Enabled)

        f.Controls("Txt_QQ号码").Value = "20002"
        Assert.True(f.Controls("Btn_公司信息取消").Enabled)
        ' A cancel button from a different section still reverts the QQ edit, in the row and the
        ' text box. The stored value stays as saved.
        f.Controls("Btn_公司信息取消").PerformClick()
        Assert.Equal("10001", t.Current("QQ号码"))
        Assert.Equal("10001", f.Controls("Txt_QQ号码").Value)
        Assert.Equal("10001", Stored("Select [QQ号码] From {通讯录} Where [节点编号] = " & contact))
        Assert.False(f.Controls("Btn_取消").Enabled)
        Assert.False(f.Controls("Btn_个人信息保存").Enabled)
    End Sub

    <Fact>
    Sub ASecondLevelFolderShowsItsChildren()
        Dim outer = AddNode(1, "第一层组", "0", 0)
        Dim inner = AddNode(outer, "第二层组", "0", 0)
        Dim contact = AddNode(inner, "第三层联系人", "1", 0)
        ReopenNavigation()
        ' AllNodes searches every depth, because the second-level folder is not a direct child of
        ' the root.
        Dim innerNode = Tree().AllNodes.First(Function(n) n.Name = CStr(inner))
        Assert.Equal({CStr(contact)}, innerNode.Nodes.Select(Function(n) n.Name).ToArray())
        Assert.Equal("第三层联系人", innerNode.Nodes(0).Text)
    End Sub

    <Fact>
    Sub TheContactGridShowsTheConfiguredColumnsInOrder()
        ' These are the visible columns set for 通讯录 in the column settings table, ordered by
        ' _SortKey.
        Dim shown = DataTables("表列宽设置").Base.Select("[表名称] = '通讯录' And [显隐] = True", "[_SortKey]").Select(Function(r) CStr(r("列名")))
        Dim t As Foxtable.Table = ContactWindow().Controls("Tbl_通讯录表").Table
        Dim cols = t.Grid.Columns.Cast(Of SWF.DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex)
        ' The grid must show 节点类型 first and then the configured columns, in order of DisplayIndex.
        Assert.Equal({"节点类型"}.Concat(shown).ToArray(), cols.Select(Function(c) c.DataPropertyName).ToArray())
    End Sub
End Class
