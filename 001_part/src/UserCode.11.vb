' Handlers for the contacts and memo windows. Contacts save or cancel, then disable the eight
' save/cancel buttons. Memos are rows of 备忘录 whose 节点类型 is "0" for a folder and "1" for a memo,
' and each tree node's Name holds its row's 节点编号. The memo text lives in two RichTextBox editors.
' Save and cancel move it between them and the 备忘录内容 field through the temporary file named by
' Vars("MemoSaveFileName"), emptying that file after each use. The tree commands act on 备忘录树 of
' the 系统导航窗口 form and save every change at once.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode
#Region "通讯录管理"
    '************通讯录管理:保存******************
    ' 功能：保存通讯录,保存和取消按钮恢复不可用(Btn_按钮可用的反向)
    '**************************
    Public Sub 通讯录管理保存(ByVal e As Foxtable.ControlEventArgs)
        DataTables("通讯录").Save()
        通讯录管理按钮不可用(e.Form)
    End Sub

    '************通讯录管理:取消******************
    Public Sub 通讯录管理取消(ByVal e As Foxtable.ControlEventArgs)
        DataTables("通讯录").RejectChanges()
        通讯录管理按钮不可用(e.Form)
    End Sub

    Private Sub 通讯录管理按钮不可用(ByVal Frm As Foxtable.WinForm.Form)
        ' All eight buttons are disabled, the main pair and one pair per information page, and
        ' each name must exist on the form.
        For Each BtnName As String In New String() {"Btn_保存", "Btn_取消", "Btn_个人信息保存", "Btn_个人信息取消", "Btn_公司信息保存", "Btn_公司信息取消", "Btn_其他信息保存", "Btn_其他信息取消"}
            Frm.Controls(BtnName).Enabled = False
        Next
    End Sub

    '************通讯录树:逐层建立子节点******************
    ' 功能：为节点下的每个文件夹用建立子类节点函数建立其子节点,直到最深一层
    '**************************
    Private Sub 建立通讯录各层子节点(ByVal ParentNode As TreeNode)
        For Each Node As TreeNode In ParentNode.Nodes
            ' A node's Name is its 节点编号, so it must be numeric text for CInt.
            Dim Row As DataRow = DataTables("通讯录").Find("[节点编号] = " & CInt(Node.Name))
            ' Only folder rows (type "0") get children, so the recursion stops at memos, at rows
            ' not found and at folders with no children.
            If Row IsNot Nothing AndAlso Row("节点类型") = "0" Then
                Functions.Execute("建立子类节点函数", CInt(Node.Name), Node)
                建立通讯录各层子节点(Node)
            End If
        Next
    End Sub
#End Region

#Region "备忘录管理"
    '************备忘录管理:保存******************
    ' 功能：编辑框的RTF经临时文件MemoSaveFileName存入备忘录内容,另一个编辑框也载入它,保存备忘录表,按钮恢复不可用
    '**************************
    Public Sub 备忘录管理保存(ByVal e As Foxtable.ControlEventArgs)
        Dim Cur As Row = Tables("备忘录").Current
        ' Only a memo row has editor content to store; for a folder or no current row, only the
        ' table save and button reset below run.
        If Cur IsNot Nothing AndAlso Cur("节点类型") = "1" Then
            Dim dr As DataRow = Cur.DataRow
            Dim Edits As System.Windows.Forms.RichTextBox() = 备忘录编辑框(e.Form)
            ' The record holds the text of the editor typed in, which may be the one on another page.
            If Edits(0).Text <> CStr(Cur("备忘录文本内容")) AndAlso Edits(1).Text = CStr(Cur("备忘录文本内容")) Then Array.Reverse(Edits)
            '保存，为该行创建数据库中的行，SQLInsertFile才能写入
            dr.Save()
            ' The stream type is named: Mono's SaveFile(path) writes plain text to a path not ending in .rtf.
            Edits(0).SaveFile(Vars("MemoSaveFileName"), System.Windows.Forms.RichTextBoxStreamType.RichText)
            ' The other editor reloads the saved file so both show the stored text.
            Edits(1).LoadFile(Vars("MemoSaveFileName"))
            ' The file's content is written into 备忘录内容 of the row saved just above.
            dr.SQLInsertFile("备忘录内容", Vars("MemoSaveFileName"))
            ' The temporary file is emptied rather than deleted, so no memo text stays in it
            ' between uses.
            FileSys.WriteAllText(Vars("MemoSaveFileName"), "", False)
        End If
        ' The whole table is saved, covering changes to rows other than the current memo.
        DataTables("备忘录").Save()
        ' The hidden 按钮不可用 button is clicked to run its handler, the same one MemoManage_AfterLoad
        ' clicks for the initial state.
        e.Form.Controls("按钮不可用").PerformClick()
    End Sub

    '************备忘录管理:取消******************
    ' 功能：放弃修改,两个编辑框重新显示已保存的备忘录,按钮恢复不可用
    '**************************
    Public Sub 备忘录管理取消(ByVal e As Foxtable.ControlEventArgs)
        Dim Edits As System.Windows.Forms.RichTextBox() = 备忘录编辑框(e.Form)
        Dim Cur As Row

        ' Changes are rejected first so the current row and its stored content read below are the
        ' saved ones.
        DataTables("备忘录").RejectChanges()
        Cur = Tables("备忘录").Current
        ' SQLLoadFile's result decides the branch: only a memo whose stored content loads into the
        ' file fills the editors, while a folder, no current row or a failed load leaves both
        ' editors empty.
        If Cur IsNot Nothing AndAlso Cur("节点类型") = "1" AndAlso Cur.DataRow.SQLLoadFile("备忘录内容", Vars("MemoSaveFileName")) Then
            For Each Edit As System.Windows.Forms.RichTextBox In Edits
                Edit.LoadFile(Vars("MemoSaveFileName"))
            Next
            FileSys.WriteAllText(Vars("MemoSaveFileName"), "", False)
        Else
            For Each Edit As System.Windows.Forms.RichTextBox In Edits
                Edit.Clear()
            Next
        End If
        ' A focused editor writes its reloaded text back to the row (HandleMemoText_Changed); that is no change.
        DataTables("备忘录").RejectChanges()
        e.Form.Controls("按钮不可用").PerformClick()
    End Sub

    ''' <summary>The two editors, first the one the selected page shows (as HandleMemoText_Changed chooses it).</summary>
    Private Function 备忘录编辑框(ByVal Frm As Foxtable.WinForm.Form) As System.Windows.Forms.RichTextBox()
        ' The editors are found by the names MemoManage_AfterLoad gives them, inside the base
        ' WinForms controls of their panels.
        Dim TabControlMemo As Foxtable.WinForm.TabControl = Frm.Controls("备忘录页面")
        Dim MemoList As System.Windows.Forms.RichTextBox = Frm.Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
        Dim RichEdit As System.Windows.Forms.RichTextBox = Frm.Controls("PanelMemo").BaseControl.Controls("MemoText")
        ' Page 0 shows MemoListText, so it comes first; any other page puts MemoText first.
        If TabControlMemo.SelectedIndex = 0 Then Return New System.Windows.Forms.RichTextBox() {MemoList, RichEdit}
        Return New System.Windows.Forms.RichTextBox() {RichEdit, MemoList}
    End Function
#End Region

#Region "备忘录目录树菜单"
    Private ReadOnly Property 备忘录树 As TreeView
        Get
            ' The tree belongs to the 系统导航窗口 form, which must be open whenever a tree command
            ' runs.
            Return Forms("系统导航窗口").Controls("备忘录树")
        End Get
    End Property

    Public Sub 备忘录树新增备忘录(ByVal e As Foxtable.ControlEventArgs)
        新增备忘录节点("1", "新建备忘录", "MemoClose_16.ico")
    End Sub

    Public Sub 备忘录树新增文件夹(ByVal e As Foxtable.ControlEventArgs)
        新增备忘录节点("0", "新建文件夹", "MemoFolderClose_16.ico")
    End Sub

    '************在选中的文件夹下新增一行和它的树节点,排在最后******************
    Private Sub 新增备忘录节点(ByVal NodeType As String, ByVal NodeName As String, ByVal ImageKey As String)
        Dim ParentNode As TreeNode = 备忘录树.SelectedNode
        ' With no selected node there is no parent folder, so nothing is added.
        If ParentNode Is Nothing Then Exit Sub
        Dim ParentID As Integer = CInt(ParentNode.Name)
        Dim NodeIndex As Integer = 0
        ' The new index is one past the largest index under the parent, with nulls ignored:
        ' children at 0 and 2 give 3, and no children give 0.
        For Each dr As DataRow In DataTables("备忘录").Select("[父节点编号] = " & ParentID)
            If Not dr.IsNull("节点索引") AndAlso dr("节点索引") >= NodeIndex Then NodeIndex = dr("节点索引") + 1
        Next
        '先展开,使未载入的子节点由BeforeExpand载入,新节点再加在其后
        ParentNode.Expand()

        Dim NodeID As Integer = Functions.Execute("获取未使用的最小的备忘录节点编号函数")
        Dim Row As Row = Tables("备忘录").AddNew()
        Row("节点编号") = NodeID
        Row("父节点编号") = ParentID
        Row("节点名称") = NodeName
        Row("节点类型") = NodeType
        Row("节点索引") = NodeIndex
        Row("创建日期") = Now
        ' The row is saved before the tree node is added, so the node appears only for a stored
        ' record.
        DataTables("备忘录").Save()

        ' The node's key is the new 节点编号, which later lookups read back from Node.Name.
        Dim NewNode As TreeNode = ParentNode.Nodes.Add(NodeID, NodeName, ImageKey)
        ' A folder gets a blank child, as the loader gives one, so it can be expanded.
        If NodeType = "0" Then NewNode.Nodes.Add("")
        备忘录树.SelectedNode = NewNode
    End Sub

    Public Sub 备忘录树删除备忘录(ByVal e As Foxtable.ControlEventArgs)
        删除备忘录节点("确定要删除备忘录[{0}]?")
    End Sub

    Public Sub 备忘录树删除文件夹(ByVal e As Foxtable.ControlEventArgs)
        删除备忘录节点("确定要删除文件夹[{0}]及其下的全部内容?")
    End Sub

    '************确认后删除选中节点的行(文件夹连同其下的全部行)和树节点,并保存******************
    Private Sub 删除备忘录节点(ByVal Question As String)
        Dim mNode As TreeNode = 备忘录树.SelectedNode
        If mNode Is Nothing Then Exit Sub
        ' {0} in the question becomes the node's text, and any answer but Yes leaves tree and
        ' table unchanged.
        If MessageBox.Show(String.Format(Question, mNode.Text), "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        ' 删除子节点 follows the tree, so every folder below is loaded into it first.
        展开全部备忘录子节点(mNode)
        Functions.Execute("删除子节点", mNode, DataTables("备忘录"))
        DataTables("备忘录").Save()
    End Sub

    Private Sub 展开全部备忘录子节点(ByVal mNode As TreeNode)
        ' A node without children ends the recursion; Expand comes before the loop so children
        ' loaded on expansion are visited too.
        If mNode.Nodes.Count = 0 Then Exit Sub
        mNode.Expand()
        For Each Node As TreeNode In mNode.Nodes
            展开全部备忘录子节点(Node)
        Next
    End Sub

    '************重命名:选中节点进入文字编辑,编辑完成后存为节点名称******************
    Public Sub 备忘录树重命名(ByVal e As Foxtable.ControlEventArgs)
        Dim tv As System.Windows.Forms.TreeView = 备忘录树.BaseControl
        If tv.SelectedNode Is Nothing Then Exit Sub
        ' Removing first keeps the handler attached only once, however often rename is chosen;
        ' removing a handler that is not attached does nothing.
        RemoveHandler tv.AfterLabelEdit, AddressOf 备忘录树重命名完成
        AddHandler tv.AfterLabelEdit, AddressOf 备忘录树重命名完成
        ' Label editing is on only for this edit, and the completion handler turns it off.
        tv.LabelEdit = True
        tv.SelectedNode.BeginEdit()
    End Sub

    Private Sub 备忘录树重命名完成(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        ' Turned off first so no further label edit can start until rename is chosen again.
        DirectCast(sender, System.Windows.Forms.TreeView).LabelEdit = False
        '未修改时Label为Nothing;空名称不接受
        If e.Label Is Nothing Then Exit Sub
        If Trim(e.Label) = "" Then
            ' Cancelling the edit keeps the old label.
            e.CancelEdit = True
            Exit Sub
        End If
        Dim Row As DataRow = DataTables("备忘录").Find("[节点编号] = " & CInt(e.Node.Name))
        ' With no matching row, the tree keeps the new label but nothing is stored.
        If Row Is Nothing Then Exit Sub
        Row("节点名称") = e.Label
        DataTables("备忘录").Save()
    End Sub

    '************上移/下移:与相邻节点交换位置,父节点下各节点的索引写回节点索引(同通讯录树的上移/下移)******************
    Public Sub 备忘录树上移(ByVal e As Foxtable.ControlEventArgs)
        Dim SelectNode As TreeNode = 备忘录树.SelectedNode
        ' The root (no parent) and a first child have nowhere to move up.
        If SelectNode Is Nothing OrElse SelectNode.ParentNode Is Nothing OrElse SelectNode.Index <= 0 Then Exit Sub
        SelectNode.MoveUp()
        写回备忘录节点索引(SelectNode.ParentNode)
    End Sub

    Public Sub 备忘录树下移(ByVal e As Foxtable.ControlEventArgs)
        Dim SelectNode As TreeNode = 备忘录树.SelectedNode
        ' A last child has nowhere to move down.
        If SelectNode Is Nothing OrElse SelectNode.ParentNode Is Nothing OrElse SelectNode.Index >= SelectNode.ParentNode.Nodes.Count - 1 Then Exit Sub
        SelectNode.MoveDown()
        写回备忘录节点索引(SelectNode.ParentNode)
    End Sub

    Private Sub 写回备忘录节点索引(ByVal ParentNode As TreeNode)
        备忘录树.Select()   '使当前树获取焦点。
        For Each Node As TreeNode In ParentNode.Nodes
            ' The blank placeholder child has an empty Name and is skipped.
            If Node.Name > "" Then
                Dim Row As DataRow = DataTables("备忘录").Find("[节点编号] = " & CInt(Node.Name))
                ' Every sibling's 节点索引 is rewritten to its position, not just the two swapped, so
                ' the stored order matches the tree.
                If Row IsNot Nothing Then Row("节点索引") = Node.Index
            End If
        Next
        DataTables("备忘录").Save()
    End Sub
#End Region

#Region "备忘录搜索"
    '************备忘录搜索:按所选字段筛选搜索结果表(所有字段为标题或内容)******************
    Public Sub 备忘录搜索内容改变(ByVal e As Foxtable.ControlEventArgs)
        Dim SearchText As String = Trim(e.Form.Controls("搜索内容文本框").Text)
        Dim Field As String = e.Form.Controls("搜索字段组合框").Text
        ' Single quotes are doubled for the filter string, so a'b is searched as a''b.
        Dim LikeText As String = " Like '%" & Replace(SearchText, "'", "''") & "%'"
        Dim Filter As String

        If SearchText = "" Then
            '没有搜索内容时清空搜索结果表
            Filter = "[_Identify] Is NULL"
        ElseIf Field = "所有字段" Then
            ' 所有字段 matches either the node name or the plain memo text.
            Filter = "[节点名称]" & LikeText & " Or [备忘录文本内容]" & LikeText
        Else
            '所选字段是表列宽设置中的列标题,对应的列名
            Dim ColRow As DataRow = DataTables("表列宽设置").Find("[表名称] = '备忘录' And [列标题] = '" & Replace(Field, "'", "''") & "'")
            ' A caption not found among 备忘录's settings ends the handler, leaving the previous
            ' results loaded.
            If ColRow Is Nothing Then Exit Sub
            Filter = "[" & ColRow("列名") & "]" & LikeText
        End If
        ' Setting LoadFilter and then Load(True) fetches only the matching rows into the results
        ' table.
        DataTables("备忘录搜索_搜索结果表").LoadFilter = Filter
        DataTables("备忘录搜索_搜索结果表").Load(True)
    End Sub
#End Region
End Module
