' Exercises the memo tree in 系统导航窗口, the editor window 备忘录管理 and the search window 备忘录搜索, all
' working on rows of 备忘录. AddMemo writes saved rows straight into the table, and StoreRtf attaches
' RTF bytes to a row's 备忘录内容 column. Stored and ChildrenStored read back what reached the database
' through SQL on the 精英商务助理数据库 connection. Tree tests select a node by calling 递归查找备忘录父节点 with its
' id and then 展开备忘录节点, in that order, before a right mouse-up opens the menu. Each test uses its
' own node ids, from 100 upwards in steps of ten, so rows kept from other tests do not collide.
Imports System.Windows.Forms

Public Class MemoTests
    Public Sub New()
        TestProject.Open()
    End Sub

    Private Shared ReadOnly Property MemoTree As WinForm.TreeView
        Get
            ' The navigation window is looked up on every access rather than held in a field.
            Return Forms("系统导航窗口").Controls("备忘录树")
        End Get
    End Property

    ''' <summary>A saved row of 备忘录.</summary>
    Private Shared Function AddMemo(id As Integer, parent As Integer, name As String, type As String, index As Integer) As Foxtable.DataRow
        Dim r = Tables("备忘录").AddNew()
        r("节点编号") = id : r("父节点编号") = parent : r("节点名称") = name : r("节点类型") = type : r("节点索引") = index
        ' Save writes the row at once, so SQL queries and a reloaded tree see it. The underlying
        ' DataRow is returned for FindRow and SQLInsertFile.
        r.Save()
        Return r.DataRow
    End Function

    Private Shared Sub StoreRtf(row As Foxtable.DataRow, text As String)
        Dim file = IO.Path.GetTempFileName()
        Using rtb As New RichTextBox With {.Text = text}
            ' SaveFile with only a path writes rich text, so the temp file holds RTF, and its
            ' bytes go into the 备忘录内容 column.
            rtb.SaveFile(file)
        End Using
        row.SQLInsertFile("备忘录内容", file)
    End Sub

    ''' <summary>Collapses and expands the root, as a user does to see rows added since.</summary>
    Private Shared Sub ReloadTree()
        MemoTree.Nodes(0).Expanded = False
        MemoTree.Nodes(0).Expand()
    End Sub

    Private Shared Function Editor(name As String) As RichTextBox
        ' Only "MemoText" selects the editor in PanelMemo; any other name returns MemoListText
        ' from Panel1 of SplitWinMemo.
        If name = "MemoText" Then Return Forms("备忘录管理").Controls("PanelMemo").BaseControl.Controls("MemoText")
        Return Forms("备忘录管理").Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
    End Function

    Private Shared Function Stored(sql As String) As Object
        ' Runs the query on the project's named connection and returns its single value, which the
        ' Count(*) and single-field queries below need.
        Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = sql}
        Return cmd.ExecuteScalar()
    End Function

    Private Shared Sub MoveTo(row As Foxtable.DataRow)
        ' Setting Position makes the row current, and the editor window loads its content in
        ' response to that.
        Tables("备忘录").Position = Tables("备忘录").FindRow(row)
    End Sub

    <Fact>
    Sub NavigationWindowShowsTheRootAndFirstLevel()
        Dim root = MemoTree.Nodes(0)
        Assert.Equal("0", root.Name)
        Assert.Equal("我的备忘录", root.Text)
        ' The root is named "0", and its first level holds node "1", 所有备忘录.
        Assert.Contains(root.Nodes, Function(n) n.Name = "1" AndAlso n.Text = "所有备忘录")
    End Sub

    <Fact>
    Sub ExpandingAFolderShowsItsChildrenInOrder()
        ' Folder 100 gets two memos and a subfolder, with indices chosen to test the order of the
        ' children.
        AddMemo(100, 0, "展开文件夹", "0", 9)
        AddMemo(101, 100, "乙", "1", 2)
        AddMemo(102, 100, "甲", "1", 1)
        AddMemo(103, 100, "子文件夹", "0", 3)
        ReloadTree()
        Dim folder = MemoTree.Nodes(0).Nodes.First(Function(n) n.Name = "100")
        folder.Expand()
        ' Folders come before memos, and memos are ordered by index: folder 103 (type 0, index 3)
        ' comes first, then memo 102 (index 1), then memo 101 (index 2).
        Assert.Equal({"103", "102", "101"}, folder.Nodes.Select(Function(n) n.Name).ToArray())
        ' Subfolder 103 has no stored children, yet it is expected to carry exactly one child
        ' node.
        Assert.Equal(1, folder.Nodes(0).Nodes.Count)
    End Sub

    <Fact>
    Sub TreeMenuItemsFollowTheNode()
        AddMemo(110, 0, "菜单文件夹", "0", 10)
        AddMemo(111, 110, "菜单备忘录", "1", 0)
        Dim menu = ContextMenus("备忘录目录树菜单")
        ' Strip is a non-public field of RibbonMenu.ContextMenu and is read by reflection so the
        ' popup can be closed after each right-click.
        Dim strip As ToolStripDropDown = GetType(RibbonMenu.ContextMenu).GetField("Strip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(menu)
        Dim rightClick = Sub(id As Integer)
                             Functions.Execute("递归查找备忘录父节点", id)
                             Functions.Execute("展开备忘录节点")
                             ' A right-button mouse-up at (5,5) on the tree opens the menu, and
                             ' the items are enabled or disabled for the node selected at that
                             ' moment.
                             TestProject.Raise(MemoTree.BaseControl, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
                             strip.Close()
                         End Sub
        ReloadTree()
        ' Root 0 allows a new folder but not renaming.
        rightClick(0)
        Assert.True(menu.Items("新增文件夹").Enabled)
        Assert.False(menu.Items("重命名").Enabled)
        ' Folder 110 allows deleting a folder and renaming, but not deleting a memo.
        rightClick(110)
        Assert.True(menu.Items("删除文件夹").Enabled)
        Assert.False(menu.Items("删除备忘录").Enabled)
        Assert.True(menu.Items("重命名").Enabled)
        ' Memo 111, the only child of its folder, allows deleting a memo but neither a new folder
        ' nor moving up.
        rightClick(111)
        Assert.True(menu.Items("删除备忘录").Enabled)
        Assert.False(menu.Items("新增文件夹").Enabled)
        Assert.False(menu.Items("上移").Enabled)
    End Sub

    <Fact>
    Sub MovingToARowLoadsItsTextIntoBothEditors()
        Forms("备忘录管理").Open()
        Dim folder = AddMemo(120, 0, "内容文件夹", "0", 11)
        Dim memo = AddMemo(121, 120, "有内容的备忘录", "1", 0)
        StoreRtf(memo, "stored memo text")
        MoveTo(folder)
        ' Moving to the folder first means the position really changes when the memo becomes
        ' current.
        MoveTo(memo)
        Assert.Equal("stored memo text", Editor("MemoText").Text.Trim())
        Assert.Equal("stored memo text", Editor("MemoListText").Text.Trim())
        ' The file named by the variable MemoSaveFileName must hold zero bytes after the load.
        Assert.Equal(0, New IO.FileInfo(Vars("MemoSaveFileName")).Length)
        ' A folder has no content, so both editors are cleared.
        MoveTo(folder)
        Assert.Equal("", Editor("MemoText").Text)
        Assert.Equal("", Editor("MemoListText").Text)
    End Sub

    <Fact>
    Sub ClickingALinkInAMemoOpensIt()
        Forms("备忘录管理").Open()
        For Each link In {"www.example.com", "https://secure.example/"}
            Raise(Editor("MemoText"), "OnLinkClicked", New LinkClickedEventArgs(link))
        Next
        Assert.Equal({"https://secure.example/", "http://www.example.com"}, Host.Launched.Take(2).ToArray())
    End Sub

    <Fact>
    Sub TypingIntoTheFocusedEditorWritesTheTextAndEnablesSaving()
        Forms("备忘录管理").Open()
        MoveTo(AddMemo(130, 0, "输入", "1", 12))
        Forms("备忘录管理").Controls("按钮不可用").PerformClick()
        ' The form is activated and the editor focused before the text is set. The assignment must
        ' then reach the current row's 备忘录文本内容 and enable both 保存 and 附件信息取消.
        Forms("备忘录管理").BaseForm.Activate()
        Editor("MemoListText").Focus()
        Editor("MemoListText").Text = "typed text"
        Assert.Equal("typed text", Tables("备忘录").Current("备忘录文本内容"))
        Assert.True(Forms("备忘录管理").Controls("保存").Enabled)
        Assert.True(Forms("备忘录管理").Controls("附件信息取消").Enabled)
    End Sub

    <Fact>
    Sub UnchangedTextStampsTheUpdateDate()
        Forms("备忘录管理").Open()
        MoveTo(AddMemo(140, 0, "未改", "1", 13))
        ' The row already holds "same text", so typing the same text changes nothing in that
        ' field, yet 更新日期 must still be filled.
        Tables("备忘录").Current("备忘录文本内容") = "same text"
        Forms("备忘录管理").BaseForm.Activate()
        Editor("MemoListText").Focus()
        Editor("MemoListText").Text = "same text"
        Assert.Equal("same text", Tables("备忘录").Current("备忘录文本内容"))
        Assert.NotNull(Tables("备忘录").Current("更新日期"))
    End Sub

    <Fact>
    Sub CtrlWSelectsAllAndTypesNothing()
        Forms("备忘录管理").Open()
        ' Page 0 of 备忘录页面 holds MemoListText.
        Forms("备忘录管理").Controls("备忘录页面").SelectedIndex = 0
        Dim rtb = Editor("MemoListText")
        rtb.Text = "select me"
        ' The caret starts at 0 with nothing selected, so a full selection afterwards can only
        ' come from the key.
        rtb.Select(0, 0)
        Dim keys As New KeyEventArgs(Windows.Forms.Keys.Control Or Windows.Forms.Keys.W)
        TestProject.Raise(rtb, "OnKeyDown", keys)
        ' SuppressKeyPress keeps the key from typing a character, and the whole text must end up
        ' selected.
        Assert.True(keys.SuppressKeyPress)
        Assert.Equal(rtb.TextLength, rtb.SelectionLength)
    End Sub

    <Fact>
    Sub FindingAndExpandingSelectsADeepMemo()
        AddMemo(150, 0, "第一层", "0", 14)
        AddMemo(151, 150, "第二层", "0", 0)
        AddMemo(152, 151, "深处的备忘录", "1", 0)
        ReloadTree()
        ' The target id goes to 递归查找备忘录父节点 first. 展开备忘录节点 must then return True and leave node 152
        ' selected under 151.
        Functions.Execute("递归查找备忘录父节点", 152)
        Assert.True(Functions.Execute("展开备忘录节点"))
        Dim node = MemoTree.SelectedNode
        Assert.Equal("152", node.Name)
        Assert.Equal("151", node.ParentNode.Name)
        ' The shared fields CurrentMemoNodeID, CurrentMemoNodeType and CurrentMemoNodeIDSet of
        ' UserCode in assembly Part006 are read by reflection. The set is expected empty once node
        ' 152 is reached.
        Dim part006 = Type.GetType("UserCode, Part006")
        Assert.Equal(152, part006.GetField("CurrentMemoNodeID").GetValue(Nothing))
        Assert.Equal("1", part006.GetField("CurrentMemoNodeType").GetValue(Nothing))
        Assert.Empty(CType(part006.GetField("CurrentMemoNodeIDSet").GetValue(Nothing), List(Of Integer)))
    End Sub

    <Fact>
    Sub CopyingAFolderCopiesItsMemosWithTheirContent()
        AddMemo(160, 0, "源文件夹", "0", 15)
        StoreRtf(AddMemo(161, 160, "被复制的备忘录", "1", 0), "copied content")
        AddMemo(162, 0, "目标文件夹", "0", 16)
        ReloadTree()
        Functions.Execute("递归查找备忘录父节点", 162)
        Functions.Execute("展开备忘录节点")
        ' The arguments are the source folder 160, the target folder 162, and the selected tree
        ' node that receives the copied child node.
        Functions.Execute("复制备忘录子节点", 160, 162, MemoTree.SelectedNode)
        ' The copy is found by its new parent, and its 备忘录内容 bytes are loaded into a temp file and
        ' read back as RTF to compare the text.
        Dim copy = DataTables("备忘录").Find("[父节点编号] = 162")
        Assert.Equal("被复制的备忘录", copy("节点名称"))
        Dim file = IO.Path.GetTempFileName()
        Assert.True(copy.SQLLoadFile("备忘录内容", file))
        Using rtb As New RichTextBox
            rtb.LoadFile(file)
            Assert.Equal("copied content", rtb.Text.Trim())
        End Using
        ' The copied memo also shows as the first child of the selected target node.
        Assert.Equal("被复制的备忘录", MemoTree.SelectedNode.Nodes(0).Text)
    End Sub

    <Fact>
    Sub SearchWindowOpensWithItsFieldList()
        Forms("备忘录搜索").Open()
        Dim combo As WinForm.ComboBox = Forms("备忘录搜索").Controls("搜索字段组合框")
        Assert.Equal({"所有字段", "标题", "内容", "更新日期"}, combo.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToArray())
        Assert.Equal(0, combo.SelectedIndex)
        ' The 节点类型 column of the result table is captioned "〓".
        Assert.Equal("〓", Tables("备忘录搜索_搜索结果表").Cols("节点类型").Caption)
        Forms("备忘录搜索").Close()
    End Sub

    <Fact>
    Sub AWrittenMemoIsBackAfterTheProjectIsOpenedAgain()
        Dim f = Forms("备忘录管理")
        f.Open()
        MoveTo(AddMemo(170, 0, "保存的备忘录", "1", 17))
        f.Controls("备忘录页面").SelectedIndex = 1
        f.BaseForm.Activate()
        Editor("MemoText").Focus()
        Editor("MemoText").Text = "written memo"
        ' Saved from the list page, whose editor was not typed in.
        f.Controls("备忘录页面").SelectedIndex = 0
        f.Controls("保存").PerformClick()
        ' 保存 disables itself once the text is stored.
        Assert.False(f.Controls("保存").Enabled)
        Assert.Equal("written memo", Editor("MemoListText").Text.Trim())
        Assert.Equal("written memo", Stored("Select [备忘录文本内容] From {备忘录} Where [节点编号] = 170"))
        ' The stored 备忘录内容 bytes are read as ASCII, and any RTF document begins with "{\rtf".
        Assert.StartsWith("{\rtf", Text.Encoding.ASCII.GetString(Stored("Select [备忘录内容] From {备忘录} Where [节点编号] = 170")))

        f.Controls("备忘录页面").SelectedIndex = 1
        Editor("MemoText").Focus()
        Editor("MemoText").Text = "discarded text"
        ' Typing again enables 附件信息取消, which must bring back the last saved text in both the
        ' editor and the row.
        Assert.True(f.Controls("附件信息取消").Enabled)
        f.Controls("附件信息取消").PerformClick()
        Assert.Equal("written memo", Editor("MemoText").Text.Trim())
        Assert.Equal("written memo", Tables("备忘录").Current("备忘录文本内容"))
        ' After the cancel, no change is pending and 取消 stays disabled.
        Assert.False(DataTables("备忘录").HasChanges)
        Assert.False(f.Controls("取消").Enabled)
        f.Controls("备忘录页面").SelectedIndex = 0

        ' Opened again: the rows come from the database file, and the window shows the stored memo.
        f.Close()
        DataTables("备忘录").Load(True)
        f.Open()
        ' Row 170 is looked up again in the reloaded table rather than reusing the DataRow from
        ' before the reload.
        MoveTo(DataTables("备忘录").Find("[节点编号] = 170"))
        Assert.Equal("written memo", Editor("MemoText").Text.Trim())
        Assert.Equal("written memo", Editor("MemoListText").Text.Trim())
    End Sub

    ''' <summary>Selects a node and right-clicks the tree, as the user opens the menu; the item is then clicked.</summary>
    Private Shared Sub MenuClick(id As Integer, item As String)
        Dim strip As ToolStripDropDown = GetType(RibbonMenu.ContextMenu).GetField("Strip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(ContextMenus("备忘录目录树菜单"))
        Functions.Execute("递归查找备忘录父节点", id)
        Functions.Execute("展开备忘录节点")
        TestProject.Raise(MemoTree.BaseControl, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        ' The item is clicked while the strip is open, then the strip is closed so the next
        ' MenuClick starts with no popup showing.
        strip.Items(item).PerformClick()
        strip.Close()
    End Sub

    Private Shared Function ChildrenStored(parent As Integer) As String
        Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库",
            .CommandText = "Select [节点编号], [节点名称], [节点类型], [节点索引] From {备忘录} Where [父节点编号] = " & parent & " Order By [节点索引]"}
        ' Returns "name,type,index" for each child, in 节点索引 order and joined by ";". For example,
        ' "新建文件夹,0,0;新建备忘录,1,1". With no children it returns an empty string.
        Return String.Join(";", cmd.ExecuteReader().DataRows.Select(Function(r) r("节点名称") & "," & r("节点类型") & "," & r("节点索引")))
    End Function

    <Fact>
    Sub TreeMenuAddsRenamesAndMovesNodes()
        AddMemo(180, 0, "菜单操作", "0", 18)
        ReloadTree()
        MenuClick(180, "新增文件夹")
        ' Each MenuClick of a "new" item leaves the new node selected, and the node's Name is its
        ' id.
        Dim folderId = CInt(MemoTree.SelectedNode.Name)
        MenuClick(180, "新增备忘录")
        Dim memoId = CInt(MemoTree.SelectedNode.Name)
        ' New nodes go under 180 with indices 0 and 1, in the order they were added.
        Assert.Equal("新建文件夹,0,0;新建备忘录,1,1", ChildrenStored(180))
        Assert.Equal({"新建文件夹", "新建备忘录"}, MemoTree.SelectedNode.ParentNode.Nodes.Select(Function(n) n.Text).ToArray())

        MenuClick(memoId, "重命名")
        Dim tv As TreeView = MemoTree.BaseControl
        ' 重命名 must start label editing. The test writes into the tree's edit TextBox and ends the
        ' edit without cancelling, which must store the new name.
        Assert.True(tv.SelectedNode.IsEditing)
        tv.Controls.OfType(Of TextBox).First().Text = "改名的备忘录"
        tv.SelectedNode.EndEdit(False)
        Assert.Equal("改名的备忘录", Stored("Select [节点名称] From {备忘录} Where [节点编号] = " & memoId))
        Assert.Equal("改名的备忘录", tv.SelectedNode.Text)

        MenuClick(memoId, "上移")
        ' 上移 swaps the two indices: the memo goes to 0 and the folder to 1.
        Assert.Equal("改名的备忘录,1,0;新建文件夹,0,1", ChildrenStored(180))
        Assert.Equal(CStr(memoId), MemoTree.SelectedNode.ParentNode.Nodes(0).Name)
        MenuClick(memoId, "下移")
        ' 下移 swaps them back, and the folder is again the first child node of 180.
        Assert.Equal("新建文件夹,0,0;改名的备忘录,1,1", ChildrenStored(180))
        Assert.Equal(folderId, CInt(MemoTree.Nodes(0).Nodes.First(Function(n) n.Name = "180").Nodes(0).Name))
    End Sub

    <Fact>
    Sub TreeMenuDeletesAMemoAndAFolderWithAllBelow()
        AddMemo(190, 0, "删除操作", "0", 19)
        AddMemo(191, 190, "删除的备忘录", "1", 0)
        AddMemo(192, 190, "子文件夹", "0", 1)
        AddMemo(193, 192, "深处的备忘录", "1", 0)
        ReloadTree()
        ' The confirmation is modal, so its answer is queued before the click. Yes deletes memo
        ' 191 and leaves only 192 under 190.
        DialogAnswers.Answer("Yes")
        MenuClick(191, "删除备忘录")
        Assert.Equal(0L, Stored("Select Count(*) From {备忘录} Where [节点编号] = 191"))
        Assert.Equal({"192"}, MemoTree.Nodes(0).Nodes.First(Function(n) n.Name = "190").Nodes.Select(Function(n) n.Name).ToArray())

        ' Answering No keeps all three rows: folder 190, its subfolder 192 and memo 193 inside it.
        DialogAnswers.Answer("No")
        MenuClick(190, "删除文件夹")
        Assert.Equal(3L, Stored("Select Count(*) From {备忘录} Where [节点编号] In (190, 192, 193)"))
        DialogAnswers.Answer("Yes")
        MenuClick(190, "删除文件夹")
        ' Yes deletes the folder with everything below it, including 193 inside 192, and removes
        ' its tree node.
        Assert.Equal(0L, Stored("Select Count(*) From {备忘录} Where [节点编号] In (190, 192, 193)"))
        Assert.DoesNotContain(MemoTree.Nodes(0).Nodes, Function(n) n.Name = "190")
    End Sub

    <Fact>
    Sub SearchFindsOneOfTwoMemosByTheChosenField()
        ' The text is set on the DataRows that AddMemo returns after saving them, so the table is
        ' saved again to store it.
        AddMemo(200, 0, "购物清单", "1", 20)("备忘录文本内容") = "牛奶和面包"
        AddMemo(201, 0, "会议记录", "1", 21)("备忘录文本内容") = "项目进度"
        DataTables("备忘录").Save()
        Forms("备忘录搜索").Open()
        Try
            Dim result = DataTables("备忘录搜索_搜索结果表")
            Assert.Equal(0, result.DataRows.Count)
            Dim box = Forms("备忘录搜索").Controls("搜索内容文本框")
            ' Setting the text runs the search. Under the default field 所有字段, "进度" finds 会议记录 by
            ' its content.
            box.Text = "进度"
            Assert.Equal({"会议记录"}, result.DataRows.Select(Function(r) CStr(r("节点名称"))).ToArray())
            Forms("备忘录搜索").Controls("搜索字段组合框").Text = "标题"
            box.Text = "牛奶"
            ' Under 标题 only titles are searched, so "牛奶", which is only in content, finds nothing.
            Assert.Equal(0, result.DataRows.Count)
            box.Text = "购物"
            Assert.Equal({"购物清单"}, result.DataRows.Select(Function(r) CStr(r("节点名称"))).ToArray())
            box.Text = ""
            ' Empty search text clears the results rather than listing everything.
            Assert.Equal(0, result.DataRows.Count)
        Finally
            ' Finally closes the window even when an assertion fails, so it is not left open for
            ' later tests.
            Forms("备忘录搜索").Close()
        End Try
    End Sub
End Class
