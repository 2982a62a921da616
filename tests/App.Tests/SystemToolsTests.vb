' Drives the dictionary, column-width settings and developer workbench windows, and checks their
' effect both in memory and in the stored database. Stored runs one scalar SQL command on the
' connection name passed, and StoredNames joins one category's names with '|' in _SortKey order so
' a test can compare row order before and after a move. Windows open through the navigation
' window's buttons, and confirmation dialogs are answered with DialogAnswers before the click that
' shows them. Tests that add rows use table names of their own so that rows left by earlier tests
' do not change their counts.
Imports System.Windows.Forms

Public Class SystemToolsTests
    Public Sub New()
        TestProject.Open()
    End Sub

    Private Shared Function Stored(sql As String, Optional connection As String = "") As Object
        Return New SQLCommand With {.CommandText = sql, .ConnectionName = connection}.ExecuteScalar()
    End Function

    Private Shared Function StoredNames(category As String) As String
        ' The category is pasted into the SQL text, so it must hold no single quote. The inner
        ' query sorts by _SortKey before the names are joined.
        Return CStr(Stored("SELECT group_concat([名称], '|') FROM (SELECT [名称] FROM [词典] WHERE [类别] = '" & category & "' ORDER BY [_SortKey])"))
    End Function

    Private Shared Function OpenDictionary() As WinForm.Form
        Forms("系统导航窗口").Controls("Btn_系统词典").PerformClick()
        Return Forms("系统词典")
    End Function

    <Fact>
    Sub ADictionaryPageShowsOnlyItsCategory()
        Dim f = OpenDictionary()
        f.Controls("Tab_页签").SelectedIndex = 1
        Dim t = Tables("系统词典_关系")
        ' Tab index 1 is the 关系 page. Its table must hold exactly the stored rows of that
        ' category, and all of them must have 类别 关系.
        Assert.Equal(CLng(Stored("SELECT count(*) FROM [词典] WHERE [类别] = '关系'")), CLng(t.Rows.Count))
        Assert.All(t.Rows, Sub(r) Assert.Equal("关系", r("类别")))
        f.Close()
    End Sub

    <Fact>
    Sub MovingUpSwapsWithTheRowAboveAndClosingWithNoKeepsTheDatabase()
        Dim before = StoredNames("基本账户").Split("|"c)
        Dim f = OpenDictionary()
        Dim t = Tables("系统词典_基本账户")
        t.Grid.Focus()
        ' Position 1 is the second row. Moving it up swaps it with row 0, and the position follows
        ' it to 0.
        t.Position = 1
        f.Controls("Btn_上移").Select()
        f.Controls("Btn_上移").PerformClick()
        Assert.Equal(before(1), t.Rows(0)("名称"))
        Assert.Equal(before(0), t.Rows(1)("名称"))
        Assert.Equal(0, t.Position)
        ' A second click on the top row changes neither the order nor the position.
        f.Controls("Btn_上移").PerformClick()
        Assert.Equal(before(1), t.Rows(0)("名称"))
        Assert.Equal(0, t.Position)
        ' Answering No to the close prompt drops the swap: 词典 has no pending changes and the
        ' stored order is as before.
        DialogAnswers.Answer("No")
        f.Controls("Btn_关闭").PerformClick()
        Assert.False(f.Opened)
        Assert.False(DataTables("词典").HasChanges)
        Assert.Equal(String.Join("|", before), StoredNames("基本账户"))
    End Sub

    <Fact>
    Sub ClosingWithNewEntriesAndYesSavesThem()
        Dim f = OpenDictionary()
        f.Controls("Tab_页签").SelectedIndex = 1
        Dim r = Tables("系统词典_关系").AddNew()
        r("类别") = "关系"
        r("名称") = "邻居"
        ' Yes saves the new entry. As the last in _SortKey order, it ends the joined list.
        DialogAnswers.Answer("Yes")
        f.Controls("Btn_关闭").PerformClick()
        Assert.False(f.Opened)
        Assert.EndsWith("|邻居", StoredNames("关系"))
    End Sub

    ''' <summary>Adds and saves column-settings rows of a table name of this test's own.</summary>
    Private Shared Sub AddColumnSettings(tableName As String, ParamArray cols() As String)
        For Each c In cols
            Dim r = Tables("表列宽设置").AddNew()
            r("表名称") = tableName
            r("列名") = c
            r("列标题") = c & "标题"
            r("显隐") = True
            ' The width is 50 plus the name's length, so 甲 gets 51 and 乙乙 gets 52, which shows
            ' which fields moved with each row.
            r("宽度") = 50 + c.Length
        Next
        DataTables("表列宽设置").Save()
    End Sub

    <Fact>
    Sub MovingAColumnSettingDownSwapsTheFourFieldsAndSaves()
        AddColumnSettings("下移测试表", "甲", "乙乙")
        Forms("系统导航窗口").Controls("Btn_表列宽设置").PerformClick()
        Dim f = Forms("表列宽设置")
        Dim tree As TreeView = f.Controls("Trv_列宽设置目录表").BaseControl
        ' Each table name is a child of the first root node. Selecting this test's name fills
        ' 表列宽设置_Tbl_显示 with its two rows.
        tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "下移测试表")
        Dim t = Tables("表列宽设置_Tbl_显示")
        Assert.Equal(2, t.Rows.Count)
        t.Grid.Focus()
        t.Position = 0
        f.Controls("Btn_下移").PerformClick()
        Assert.Equal(1, t.Position)
        ' After 下移 on row 0, the rows trade 列名, 列标题 and 宽度, so 甲|甲标题|51 now comes second. The
        ' position follows to 1, and the stored _SortKey order changes with no save click.
        Assert.Equal("乙乙|乙乙标题|52,甲|甲标题|51", String.Join(",", t.Rows.Select(Function(r) r("列名") & "|" & r("列标题") & "|" & r("宽度"))))
        Assert.Equal("乙乙,甲", Stored("SELECT group_concat([列名]) FROM (SELECT [列名] FROM [表列宽设置] WHERE [表名称] = '下移测试表' ORDER BY [_SortKey])", "精英商务助理数据库"))
        f.Close()
    End Sub

    ''' <summary>Clicks a cell of a grid as the mouse does.</summary>
    Private Shared Sub ClickCell(grid As DataGridView, row As Integer, col As String)
        ' The point is the centre of the cell's displayed rectangle, so the cell must be on
        ' screen. Down, up and click are raised in the order a real click produces.
        Dim r = grid.GetCellDisplayRectangle(grid.Columns(col).Index, row, False)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
        TestProject.Raise(grid, "OnMouseDown", e)
        TestProject.Raise(grid, "OnMouseUp", e)
        TestProject.Raise(grid, "OnMouseClick", e)
    End Sub

    <Fact>
    Sub UntickingShownMovesThatRowAloneToTheHiddenOnes()
        AddColumnSettings("显隐测试表", "甲", "乙", "丙", "丁")
        Forms("系统导航窗口").Controls("Btn_表列宽设置").PerformClick()
        Dim f = Forms("表列宽设置")
        Dim tree As TreeView = f.Controls("Trv_列宽设置目录表").BaseControl
        tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "显隐测试表")
        Dim shown = Tables("表列宽设置_Tbl_显示"), hidden = Tables("表列宽设置_Tbl_隐藏")
        shown.Grid.Focus()
        ' Unticking 显隐 on row 1 (乙) moves it to the hidden table. The next click targets row 3
        ' (丁), which then sits at index 2.
        ClickCell(shown.Grid, 1, "显隐")
        ClickCell(shown.Grid, 3, "列名")
        Application.DoEvents()
        ' The row clicked becomes current, though the unticked row above it has left the list.
        Assert.Equal("丁", shown.Current("列名"))
        Assert.Equal(2, shown.Grid.CurrentRow.Index)
        ' With 乙 gone, row 0 is 甲. Unticking it and clicking row 1 leaves 丙 and 丁 shown, and 甲 and
        ' 乙 hidden, in their first order.
        ClickCell(shown.Grid, 0, "显隐")
        ClickCell(shown.Grid, 1, "列名")
        Assert.Equal({"丙", "丁"}, shown.Rows.Select(Function(r) CStr(r("列名"))).ToArray())
        Assert.Equal({"甲", "乙"}, hidden.Rows.Select(Function(r) CStr(r("列名"))).ToArray())
        f.Controls("Btn_保存").PerformClick()
        ' After saving, 显隐 reads back as 0 or 1 beside each name in _SortKey order; for example,
        ' 甲0 after the untick.
        Assert.Equal("甲0,乙0,丙1,丁1", Stored("SELECT group_concat([列名] || [显隐]) FROM (SELECT * FROM [表列宽设置] WHERE [表名称] = '显隐测试表' ORDER BY [_SortKey])", "精英商务助理数据库"))
        f.Close()
    End Sub

    <Fact>
    Sub MovingATableNodeUpFromItsMenuStoresTheNodeIndexes()
        Forms("表列宽设置").Open()
        Dim f = Forms("表列宽设置")
        Dim tree As TreeView = f.Controls("Trv_列宽设置目录表").BaseControl
        ' The node references are taken before the move, so their Index shows the new order
        ' afterwards.
        Dim second = tree.Nodes(0).Nodes(1)
        Dim first = tree.Nodes(0).Nodes(0)
        tree.SelectedNode = second
        ' A right-button mouse-up on the tree shows the 列表宽弹出菜单 menu. Its strip is a private field
        ' of RibbonMenu.ContextMenu, read through reflection to check it is visible and to click
        ' 上移.
        TestProject.Raise(tree, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0))
        Dim menu As ContextMenuStrip = GetType(RibbonMenu.ContextMenu).GetField("Strip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(ContextMenus("列表宽弹出菜单"))
        Assert.True(menu.Visible)
        menu.Items("上移").PerformClick()
        Assert.Equal(0, second.Index)
        ' The largest stored 节点索引 for each table name must match the node's new place: 0 for the
        ' moved node and 1 for the one it passed.
        Dim index = Function(n As TreeNode) CLng(Stored("SELECT max([节点索引]) FROM [表列宽设置] WHERE [表名称] = '" & n.Text & "'", "精英商务助理数据库"))
        Assert.Equal(0L, index(second))
        Assert.Equal(1L, index(first))
        f.Close()
    End Sub

    <Fact>
    Sub SystemTestEmbedsTheTestWindowInOneTab()
        Forms("系统导航窗口").Controls("Btn_系统开发工作台").PerformClick()
        Dim f = Forms("系统开发工作台")
        Dim tab As WinForm.TabControl = f.Controls("Tab_功能页面")
        f.Controls("Btn_系统测试").PerformClick()
        ' Clicking 系统测试 again after another tab is selected must reselect the single 测试窗口 page
        ' rather than add a second one. The window sits two parents below that page as a visible,
        ' non-top-level child.
        tab.SelectedIndex = 0
        f.Controls("Btn_系统测试").PerformClick()
        Assert.Equal(1, Enumerable.Range(0, tab.TabPages.Count).Count(Function(i) tab.TabPages(i).Text = "测试窗口"))
        Assert.Equal("测试窗口", tab.SelectedPage.Text)
        Assert.Same(tab.TabPages("测试窗口"), Forms("测试窗口").BaseForm.Parent.Parent)
        Assert.False(Forms("测试窗口").BaseForm.TopLevel)
        Assert.True(Forms("测试窗口").BaseForm.Visible)
    End Sub

    <Fact>
    Sub EmptyingThenLoadingAllTablesBringsBackTheStoredRows()
        ' The dictionary window stays open through the test, so its tables are among those emptied
        ' and then reloaded.
        Dim dictionary = OpenDictionary()
        Forms("系统导航窗口").Controls("Btn_系统开发工作台").PerformClick()
        Dim f = Forms("系统开发工作台")
        f.Controls("Btn_清空所有表").PerformClick()
        Assert.All(Tables, Sub(t) Assert.Equal(0, t.Rows.Count))
        f.Controls("Btn_加载所有表").PerformClick()
        ' Each table's stored row count is read with its name and connection, and the in-memory
        ' DataRows count must match it after reloading.
        Assert.All(Tables, Sub(t) Assert.Equal(CLng(Stored("SELECT count(*) FROM [" & t.Name & "]", t.DataTable.ConnectionName)), CLng(t.DataTable.DataRows.Count)))
        Assert.True(Tables("通讯录").Rows.Count > 0)
        dictionary.Close()
    End Sub
End Class
