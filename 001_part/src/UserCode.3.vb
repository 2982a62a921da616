' Event handlers for several Foxtable forms, each reading the control event arguments and driving
' controls, tables or shell actions directly. The family-member and account handlers switch a form
' between browsing and editing by toggling button visibility and input enabling. The add handler
' sets Vars("g_EditFlag") to 1 for whatever later handler reads it. The tree handlers keep 节点索引 in
' step with node positions, load memo child nodes from SQL on demand, and enable context-menu
' items by node type. Option Compare Text makes the =, <> and > string comparisons here
' case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm
Imports Foxtable.RibbonMenu

Partial Public Module UserCode


    ''' <summary>
    ''' Puts the form into adding mode. A new row is appended to 家庭成员 and stamped with 创建时间. The
    ''' add, modify and delete buttons give way to confirm and cancel, and the inputs are enabled
    ''' and cleared.
    ''' </summary>
    Public Sub AHavR0Vm4VRqeJk8v(ByVal e As Foxtable.ControlEventArgs)
        '新增家庭成员窗体的增加

        '输入新增记录的相关信息

        Dim TableName As String = "家庭成员"
        Dim mRow As Foxtable.Row

        ' Editing is switched on here and nothing in this handler switches it back off, so ending
        ' the edit must reset it.
        Tables(TableName).AllowEdit = True   '允许编辑。
        '防止引发有关表的事件
        Tables(TableName).StopRedraw()

        ' The grid is disabled while adding, so the user cannot pick another row in the middle of
        ' entry.
        e.Form.Controls("Tbl_家庭成员").Enabled = False

        ' AddNew returns the new row, and its creation time is set at once, before the user types
        ' anything.
        mRow = Tables(TableName).AddNew
        mRow("创建时间") = Date.Now

        e.Form.Controls("Btn_增加").Visible = False
        e.Form.Controls("Btn_修改").Visible = False
        e.Form.Controls("Btn_删除").Visible = False
        e.Form.Controls("Btn_确定").Visible = True
        e.Form.Controls("Btn_取消").Visible = True

        e.Form.Controls("Txt_家庭成员").Enabled = True
        e.Form.Controls("Txt_备注").Enabled = True
        e.Form.Controls("Comb_性别").Enabled = True
        e.Form.Controls("DatePk_生日").Enabled = True


        ' The inputs are cleared explicitly. The date picker takes Nothing to show no date.
        e.Form.Controls("Txt_家庭成员").Text = ""
        e.Form.Controls("Comb_性别").Text = ""
        e.Form.Controls("DatePk_生日").Value = Nothing
        e.Form.Controls("Txt_备注").Text = ""
        e.Form.Controls("Txt_更新时间").Text = ""

        e.Form.Controls("Txt_家庭成员").Select()
        ' The flag marks add mode for later handlers. ResumeRedraw pairs with the StopRedraw
        ' above.
        Vars("g_EditFlag") = 1
        Tables(TableName).ResumeRedraw()

    End Sub

    Public Sub AM1Weqqdm9z4vJPPE(ByVal e As Foxtable.ControlEventArgs)
        '新增家庭成员窗体的取消
        e.Form.Close() '关闭窗体
    End Sub

    ''' <summary>
    ''' Swaps the 列名, 列标题, 显隐 and 宽度 values of the current row with the row below, then moves the
    ''' position down so the same entry stays selected, and saves. For example, at position 2 of 5
    ''' rows, rows 2 and 3 exchange values and the position becomes 3. On the last row (Position =
    ''' Count - 1) nothing happens.
    ''' </summary>
    Public Sub AM689LBxDxixvNZVn(ByVal e As Foxtable.ControlEventArgs)
        '下移
        If CurrentTable.Position <> CurrentTable.Rows.Count - 1 Then
            Dim CurrentRow As Row = CurrentTable.Current, NextRow As Row = CurrentTable.Rows(CurrentTable.Current.Index + 1)
            '取出下一行数据
            Dim ColName As String = NextRow("列名") '英文名
            Dim ColCaption As String = NextRow("列标题") '中文名
            Dim ColVisible As Boolean = NextRow("显隐") '隐藏
            Dim ColWidth As Integer = NextRow("宽度") '宽度

            '替换下一行
            NextRow("列名") = CurrentRow("列名")
            NextRow("列标题") = CurrentRow("列标题")
            NextRow("显隐") = CurrentRow("显隐")
            NextRow("宽度") = CurrentRow("宽度")
            '将之前备份的用于行替换
            CurrentRow("列名") = ColName
            CurrentRow("列标题") = ColCaption
            '隐藏、宽度等替换
            CurrentRow("显隐") = ColVisible
            CurrentRow("宽度") = ColWidth

            CurrentTable.Position = CurrentTable.Position + 1
            ' One save writes both changed rows together.
            CurrentTable.DataTable.Save()
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected contact one place up among its siblings in 通讯录树 of 系统导航窗口. It then
    ''' rewrites 节点索引 in 通讯录 for the parent's nodes, so the stored order matches the tree.
    ''' </summary>
    Public Sub AuxDSE6jy5foSDX47(ByVal e As Foxtable.ControlEventArgs)
        '调整排序
        '在通讯录树中向上移动联系人
        Dim tree As TreeView = Forms("系统导航窗口").Controls("通讯录树"), Filter As String
        Dim Row As DataRow, SelectNode As TreeNode = tree.SelectedNode, ParentNode As TreeNode = If(SelectNode Is Nothing, Nothing, SelectNode.ParentNode)

        ' Nothing moves when there is no selection, when the node is at root level (level 0 or no
        ' parent), or when it is already first among its siblings. For example, a third child
        ' (Index 2) becomes Index 1 after MoveUp.
        If SelectNode Is Nothing OrElse ParentNode Is Nothing OrElse SelectNode.Level <= 0 OrElse SelectNode.Index <= 0 Then Exit Sub    '判断是否可移动
        SelectNode.MoveUp()
        tree.Select()   '使当前树获取焦点。

        If Not ParentNode Is Nothing Then
            '设置父节点下的所有子节点的索引
            '当前排序方式下应该是所有。

            For Each Node As TreeNode In ParentNode.AllNodes
                ' A node's Name holds its 节点编号, converted with CInt for the filter. Nodes with an
                ' empty Name are skipped. AllNodes also reaches deeper descendants, whose Index is
                ' their position under their own parent.
                If Node.Name > "" Then
                    Filter = "[节点编号] = " & CInt(Node.Name)
                    Row = DataTables("通讯录").Find(Filter)

                    If Not Row Is Nothing Then
                        Row("节点索引") = Node.Index
                    Else
                        MessageBox.Show("没有找到" & Filter)
                        Functions.Execute("系统开发日志", 1, "通讯录向上移动", "没有找到" & Filter)
                    End If
                End If
            Next
        End If

        ' The save runs once after every index is written.
        DataTables("通讯录").Save()
    End Sub

    ''' <summary>
    ''' Starts the shell on a message URI built from the value in Txt_QQ号码. An empty box (Value
    ''' Nothing) does nothing.
    ''' </summary>
    Public Sub AVstHbf1cl4cjXY6x(ByVal e As Foxtable.ControlEventArgs)
        '通过元素ID打开QQ对话窗口
        Dim QqTxt As TextBox = e.Form.Controls("Txt_QQ号码")

        If QqTxt.Value Is Nothing Then Exit Sub
        Dim p As New Process

        p.FileName = "tencent://message/?uin=" & QqTxt.Value
        p.Start()
    End Sub

    Public Sub AK3YBSn58MV55IPwx(ByVal e As Foxtable.ControlEventArgs)
        '返回主菜单
        Syscmd.Project.OpenSystemMenu()  '打开主菜单
        BaseMainForm.Show() '显示系统窗体，避免在低端机上不出现  
        TableCaptionVisible = True  '表格标题可见
    End Sub

    ''' <summary>
    ''' When the search box has a value, it clicks the filter button and then the statistics button,
    ''' in that order, with redraw held off across both clicks.
    ''' </summary>
    Public Sub A9Dk8yvFrW96Bhypn(ByVal e As Foxtable.ControlEventArgs)
        '家庭成员姓名搜索
        If e.Sender.Value Is Nothing Then Exit Sub
        Dim SearchButton As Button = e.Form.Controls("Btn_数据筛选")
        Dim ReGroupButton As Button = e.Form.Controls("Btn_数据统计")

        e.Form.StopRedraw() '意义在于既取得了输入参数，也不用再出现两次数据加载过程
        '先自动进行数据筛选
        SearchButton.PerformClick()
        '自动进行数据统计
        ReGroupButton.PerformClick()
        e.Form.ResumeRedraw()
    End Sub

    Public Sub AleWj0NvzasladMPa(ByVal e As Foxtable.ControlEventArgs)
        '报表图形窗体的打印
        Dim Chart As Foxtable.WinForm.Chart = e.Form.Controls("ChartType")
        Chart.Print(True, True)
    End Sub

    ''' <summary>
    ''' Fills a memo tree node's children on demand, using the node's Name as the parent 节点编号 in the
    ''' query. Rows are ordered by 节点类型, then 节点索引, with _Identify breaking ties.
    ''' </summary>
    Public Sub AcfEDJUOZCHjdY82j(ByVal e As Foxtable.TreeViewEventArgs)
        '首先,根据父节点编号构造SQL语句.

        'SQL语法知识点:Order By语句，默认是升序排列。如果需要降序排列则在语句结束位置空格加Desc关键字即可，如：[序号] Desc
        Dim Sql As String

        Sql = "Select  [节点编号], [节点名称] ,[节点类型] From {备忘录} Where [父节点编号] = " & CStr(e.Node.Name) & " Order By [节点类型],[节点索引],[_Identify]"

        Dim mCmd As New SQLCommand   '声明SQL命令类对象
        ' The connection name is read from the shared variable AppDBConnectName.
        mCmd.ConnectionName = Vars("AppDBConnectName") ' 处于服务端时可以省略
        mCmd.CommandText = Sql  '构造的查询语句
        Dim mTable As DataTable = mCmd.ExecuteReader()  '执行此命令返回含有查找数据的表

        Dim ChildNode As TreeNode

        ' A Nothing result leaves the node's existing children untouched.
        If mTable Is Nothing = True Then Exit Sub


        ' Clearing first removes any placeholder child and any children from an earlier expansion,
        ' so the list is never duplicated.
        e.Node.Nodes.Clear()

        For Each mRow As DataRow In mTable.DataRows
            If mRow("节点类型") = "0" Then
                '添加节点,将节点编号绑定到Name属性,将节点名称绑定到Text属性 
                ChildNode = e.Node.Nodes.Add(mRow("节点编号"), mRow("节点名称"), "MemoFolderClose_16.ico")
                ' A folder gets one empty placeholder child so it shows as expandable before its
                ' own children are loaded.
                ChildNode.Nodes.Add("")
            Else
                '添加节点,将节点编号绑定到Name属性,将节点名称绑定到Text属性
                ChildNode = e.Node.Nodes.Add(mRow("节点编号"), mRow("节点名称"), "MemoClose_16.ico")
            End If
        Next
    End Sub

    ''' <summary>
    ''' On a right-click, shows 备忘录目录树菜单 with items enabled according to the selected node's 节点编号
    ''' and 节点类型. Move up and move down also depend on the node's place among its siblings.
    ''' </summary>
    Public Sub ADQTcGZwF3t27Y05c(ByVal e As Foxtable.ControlMouseEventArgs)
        '显示右键菜单

        Dim NewFolderMenu As ContextCommand, NewMemoMenu As ContextCommand, DelFolderMenu As ContextCommand, DelMemoMemu As ContextCommand, ReNameMenu As ContextCommand, MoveUpMenu As ContextCommand, MoveDownMenu As ContextCommand
        Dim mRow As DataRow
        Dim mTree As TreeView = e.Form.Controls("备忘录树")
        Dim mNode As TreeNode = mTree.SelectedNode
        Dim bIsFindMenu As Boolean

        If mNode Is Nothing Then Exit Sub
        If mNode.Text = "所有备忘录" Then Exit Sub

        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            ' The node's Name is its 节点编号. A node without a matching 备忘录 row gets a message and no
            ' menu.
            Dim myNodeID As Integer = mNode.Name

            mRow = DataTables("备忘录").Find("节点编号 = " & CStr(myNodeID))

            If mRow Is Nothing Then
                MessageBox.Show("没有找到NodeID:" & CStr(myNodeID))
                Exit Sub
            End If

            ' The menu collection is scanned by name first, so the handler exits when no menu of
            ' that name exists.
            bIsFindMenu = False
            For Each MyContextMenu As ContextMenu In ContextMenus
                If MyContextMenu.Name = "备忘录目录树菜单" Then
                    bIsFindMenu = True
                    Exit For
                End If
            Next

            If bIsFindMenu = False Then Exit Sub

            NewMemoMenu = ContextMenus("备忘录目录树菜单").Items("新增备忘录")
            DelMemoMemu = ContextMenus("备忘录目录树菜单").Items("删除备忘录")

            NewFolderMenu = ContextMenus("备忘录目录树菜单").Items("新增文件夹")
            DelFolderMenu = ContextMenus("备忘录目录树菜单").Items("删除文件夹")
            ReNameMenu = ContextMenus("备忘录目录树菜单").Items("重命名")
            MoveUpMenu = ContextMenus("备忘录目录树菜单").Items("上移")
            MoveDownMenu = ContextMenus("备忘录目录树菜单").Items("下移")

            Select Case myNodeID
                Case 0 '-----为根节点
                    NewMemoMenu.Enabled = True
                    DelMemoMemu.Enabled = False

                    NewFolderMenu.Enabled = True
                    DelFolderMenu.Enabled = False
                    ReNameMenu.Enabled = False
                    MoveUpMenu.Enabled = False
                    MoveDownMenu.Enabled = False
                Case 1 '------为所有备忘录节点- - - - - -
                    NewMemoMenu.Enabled = False
                    DelMemoMemu.Enabled = False

                    NewFolderMenu.Enabled = False
                    DelFolderMenu.Enabled = False
                    ReNameMenu.Enabled = False
                    MoveUpMenu.Enabled = False
                    MoveDownMenu.Enabled = False
                Case Else

                    If mRow("节点类型") = "0" Then '在备忘录目录下面,可以删除一个目录和更改目录,但是不能删除备忘录
                        NewMemoMenu.Enabled = True
                        DelMemoMemu.Enabled = False

                        NewFolderMenu.Enabled = True
                        DelFolderMenu.Enabled = True
                        ReNameMenu.Enabled = True

                        ' Up is allowed for every sibling but the first, and down for every
                        ' sibling but the last. With 3 siblings, Index 0 gets only down, Index 2
                        ' only up, and Index 1 both.
                        If mNode.Index > 0 Then
                            MoveUpMenu.Enabled = True
                        Else
                            MoveUpMenu.Enabled = False
                        End If

                        If mNode.Index < mNode.ParentNode.Nodes.Count - 1 AndAlso mNode.ParentNode.Nodes.Count > 1 Then
                            MoveDownMenu.Enabled = True
                        Else
                            MoveDownMenu.Enabled = False
                        End If
                    Else       '在备忘录下面,可以增加也可以删除
                        NewMemoMenu.Enabled = False
                        DelMemoMemu.Enabled = True

                        NewFolderMenu.Enabled = False
                        DelFolderMenu.Enabled = False
                        ReNameMenu.Enabled = True
                        If mNode.Index > 0 Then
                            MoveUpMenu.Enabled = True
                        Else
                            MoveUpMenu.Enabled = False
                        End If

                        If mNode.Index < mNode.ParentNode.Nodes.Count - 1 AndAlso mNode.ParentNode.Nodes.Count > 1 Then
                            MoveDownMenu.Enabled = True
                        Else
                            MoveDownMenu.Enabled = False
                        End If
                    End If

            End Select

            '执行右键菜单
            ContextMenus("备忘录目录树菜单").Show(e.Sender, e.X, e.Y)

        End If

    End Sub

    ''' <summary>
    ''' Reloads 通讯录搜索_搜索结果表 from the database, filtered by a substring match on 节点名称拼音. An empty or
    ''' blank box loads only rows whose _Identify is NULL.
    ''' </summary>
    Public Sub A1WikSTKULPamtirY(ByVal e As Foxtable.ControlEventArgs)
        Dim cb As TextBox = e.Form.Controls("Txt_姓名拼音筛选")
        Dim str As String, cbo As Object

        cbo = Trim(cb.Text)

        If cbo = "" Then
            DataTables("通讯录搜索_搜索结果表").LoadFilter = "[_Identify] Is NULL"
            DataTables("通讯录搜索_搜索结果表").Load(True)
        Else
            ' Single quotes are doubled so the input stays inside the SQL literal. Typing zs gives
            ' [节点名称拼音] Like '%zs%'.
            str = "[节点名称拼音] Like '%" & Replace(cbo, "'", "''") & "%'"
            DataTables("通讯录搜索_搜索结果表").LoadFilter = str
            DataTables("通讯录搜索_搜索结果表").Load(True)
        End If
    End Sub

    ''' <summary>
    ''' Discards unsaved 账户名称 changes and returns the form to browsing. The inputs are disabled,
    ''' confirm and cancel are hidden, add, delete and modify are shown, the list view is
    ''' re-enabled, and table editing is switched off.
    ''' </summary>
    Public Sub AVzv4aLuQ7le00bZX(ByVal e As Foxtable.ControlEventArgs)
        '账户名称窗体：取消
        Dim accountLv As ListView

        '清除临时数据
        DataTables("账户名称").RejectChanges()

        e.Form.Controls("Txt_初始金额").Enabled = False
        e.Form.Controls("Txt_当前金额").Enabled = False
        e.Form.Controls("Txt_账户名称").Enabled = False
        e.Form.Controls("Comb_基本账户").Enabled = False
        e.Form.Controls("Comb_账户币种").Enabled = False
        e.Form.Controls("Txt_备注").Enabled = False

        '确定、取消按钮的显隐属性恢复
        e.Form.Controls("Btn_确定").Visible = False
        e.Form.Controls("Btn_取消").Visible = False

        e.Form.Controls("Btn_增加").Visible = True
        e.Form.Controls("Btn_删除").Visible = True
        e.Form.Controls("Btn_修改").Visible = True

        accountLv = e.Form.Controls("LstViewAccount")
        accountLv.Enabled = True

        Tables("账户名称").AllowEdit = False   '禁止编辑。
    End Sub

    ''' <summary>
    ''' Only enables the save and cancel buttons of the form and its three sections. AllowEdit
    ''' itself is left unchanged.
    ''' </summary>
    Public Sub AKqMh1Dk6sPwE4E9Y(ByVal e As Foxtable.ControlEventArgs)
        '联系人信息窗体允许编辑：无论是否有使用窗体默认的【查看模式】还是自建窗体自己弄的各种模式，都只是一个前台按钮是否可见等的描述而已，最终编辑的操作在后台，是否允许编辑完全由数据表是否允许编辑所决定的。

        Dim btn_保存 As Button
        Dim btn_取消 As Button
        Dim btn_个人信息保存 As Button
        Dim btn_个人信息取消 As Button
        Dim btn_公司信息保存 As Button
        Dim btn_公司信息取消 As Button
        Dim btn_其他信息保存 As Button
        Dim btn_其他信息取消 As Button

        btn_保存 = e.Form.Controls("Btn_保存")
        btn_取消 = e.Form.Controls("Btn_取消")

        btn_个人信息保存 = e.Form.Controls("Btn_个人信息保存")
        btn_个人信息取消 = e.Form.Controls("Btn_个人信息取消")

        btn_公司信息保存 = e.Form.Controls("Btn_公司信息保存")
        btn_公司信息取消 = e.Form.Controls("Btn_公司信息取消")

        btn_其他信息保存 = e.Form.Controls("Btn_其他信息保存")
        btn_其他信息取消 = e.Form.Controls("Btn_其他信息取消")

        btn_保存.Enabled = True
        btn_取消.Enabled = True
        btn_个人信息保存.Enabled = True
        btn_个人信息取消.Enabled = True
        btn_公司信息保存.Enabled = True
        btn_公司信息取消.Enabled = True
        btn_其他信息保存.Enabled = True
        btn_其他信息取消.Enabled = True
    End Sub

    ''' <summary>
    ''' Clicking through to 取消 makes this action behave exactly like pressing that button.
    ''' </summary>
    Public Sub A8gXhuSdSwPMxs3lS(ByVal e As Foxtable.ControlEventArgs)
        Dim btnCancel As Button

        btnCancel = e.Form.Controls("取消")
        btnCancel.PerformClick()
    End Sub

    ''' <summary>
    ''' Opens the default mail client through a mailto URI. The next handler does the same.
    ''' </summary>
    Public Sub AdE5fNJdtcAa9GqcO(ByVal e As Foxtable.ControlEventArgs)
        '增加Email，调出收件箱
        Dim p As New Process
        p.FileName = "mailto:service@support.example"
        p.Start()

    End Sub

    Public Sub AALd3zIfaFludriuX(ByVal e As Foxtable.ControlEventArgs)
        '了解更多控件(lable控件)时使用
        Dim p As New Process
        p.FileName = "mailto:service@support.example"
        p.Start()

    End Sub

    ''' <summary>
    ''' Switches the pointer to the hand cursor, like a link.
    ''' </summary>
    Public Sub AgexSWTHkZTKad0r0(ByVal e As Foxtable.ControlMouseEventArgs)
        System.Windows.Forms.Cursor.Current = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Runs when a sheet is chosen, with the sender's value as the sheet name. It builds one
    ''' mapping row per spreadsheet column, offers 通讯录's columns (minus five node columns) as 接收字段
    ''' choices, and pre-fills matching titles.
    ''' </summary>
    Public Sub AYIAUP2utUrNz0GSj(ByVal e As Foxtable.ControlEventArgs)
        '导入后，将excel文件中的标题行信息插入到导入表中

        Dim XlsBook As XLS.Book
        Dim XlsSheet As XLS.Sheet
        Dim ImportTable As Table
        Dim trow As Row
        Dim tmpTitle As String
        Dim tmpTitleField As String
        Dim strComb As String
        Dim i As Integer
        Dim tblcol As Col
        Dim tblTarget As Table

        ' A Nothing value also compares equal to "" here, so no selection exits too.
        If e.Sender.value = "" Then Exit Sub

        tblTarget = Tables("通讯录")
        ImportTable = e.Form.Controls("TblImport").Table
        ' The workbook path comes from Txt_导入文件.
        XlsBook = New XLS.Book(e.Form.Controls("Txt_导入文件").Value)
        XlsSheet = XlsBook.Sheets.Item(e.Sender.Value)

        '防止数据表引发一大堆的事件，同时也防止窗体被重绘
        ImportTable.StopRedraw()

        '清空导入文件列表
        ImportTable.DataTable.DataRows.Clear(True)

        ' Cell (0, i) is the first row of the sheet, read as titles. A sheet with 3 columns yields
        ' 3 mapping rows.
        For i = 0 To XlsSheet.Cols.Count - 1
            trow = ImportTable.AddNew
            trow("来源字段") = XlsSheet(0, i).Value   '标题行的数值赋值到来源字段中
        Next

        'tblTarget：目标表---通讯录

        For Each tblcol In tblTarget.Cols
            ' These exclusions use <>, which is case-insensitive under Option Compare Text.
            If tblcol.Name <> "节点编号" AndAlso tblcol.Name <> "节点类型" AndAlso tblcol.Name <> "父节点编号" AndAlso tblcol.Name <> "节点名称拼音" AndAlso tblcol.Name <> "节点索引" Then
                tmpTitleField = tmpTitleField & "|" & tblcol.Name
            End If
        Next
        ' Closing the list with "|" makes every target name appear as "|name|", so the check below
        ' can look for "|title|". For columns 姓名 and 电话 the list becomes "|姓名|电话|". Concatenating
        ' onto the unassigned string starts from an empty string.
        tmpTitleField = tmpTitleField & "|"

        ' The same pipe-joined string serves both as the drop-down list and as the lookup text for
        ' the matching loop.
        ImportTable.Cols("接收字段").ComboList = tmpTitleField
        ImportTable.ResumeRedraw()
        ImportTable.DataTable.Save()

        ' Pre-fill 接收字段 where a spreadsheet title equals a target column name. For a source title
        ' "电话", "|电话|" is found in "|姓名|电话|", so 接收字段 becomes "电话"; "地址" matches no "|家庭地址|". These assignments run after
        ' Save and stay as pending changes of the import table.
        For Each trow In ImportTable.Rows
            tmpTitle = trow("来源字段")
            strComb = "|" & trow("来源字段") & "|"
            ' String.Contains is ordinal, so this match is case-sensitive despite Option Compare
            ' Text.
            If tmpTitleField.Contains(strComb) = True Then
                trow("接收字段") = tmpTitle
            End If
        Next

    End Sub
End Module
