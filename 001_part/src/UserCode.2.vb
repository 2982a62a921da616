' Event handlers for Foxtable forms. Many of them find controls by name on the sender's form and
' call PerformClick on other buttons, so the real work runs in those buttons' handlers and the
' order of the calls here fixes the order of setting, filtering, counting and charting. Other
' handlers swap values between neighbouring rows of the current table, reorder tree nodes and
' write the new sibling indexes back to data tables, or open dialogs, forms and web pages. One
' handler fills the account ListView, taking its columns from the 表列宽设置 rows. Option Compare Text
' makes the module's string comparisons ignore case, including Select Case on column names and the
' n.Name > "" test.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    '年和月都已选择后，依次执行设置、筛选、统计和生成图表
    Public Sub Aw81vQdMulkdvPKDv(ByVal e As Foxtable.ControlEventArgs)
        Dim btnPie, btnPie1, btnTable, btnSet, btnFilter, btnCount As WinForm.Button
        Dim cmbMonth As WinForm.ComboBox
        Dim cmbYear As WinForm.ComboBox = e.Form.Controls("Comb_年")
        cmbMonth = e.Form.Controls("Comb_月")
        ' An empty year does nothing, and an empty month also exits, so the chain below runs only
        ' when both combos have a value.
        If cmbYear.Value Is Nothing Then
        Else
            If cmbMonth.Value Is Nothing Then
                Exit Sub
            End If
            btnSet = e.Form.Controls("Btn_数据设置")
            btnFilter = e.Form.Controls("Btn_数据筛选")
            btnCount = e.Form.Controls("Btn_数据统计")
            btnTable = e.Form.Controls("Btn_生成统计表")
            btnPie = e.Form.Controls("Btn_生成饼图")
            btnPie1 = e.Form.Controls("Btn_生成饼图1")
            ' With redraw stopped, the six buttons fire in this fixed order: set, filter, table,
            ' count, pie, second pie. The table button runs before the count button.
            e.Form.StopRedraw()     '停止整个窗口的重绘
            btnSet.PerformClick()
            btnFilter.PerformClick()
            btnTable.PerformClick()
            btnCount.PerformClick()
            btnPie.PerformClick()
            btnPie1.PerformClick()
            e.Form.ResumeRedraw()   '重新允许所有控件的重绘
        End If
    End Sub

    Public Sub AHP17ircN8dRjAUL6(ByVal e As Foxtable.ControlEventArgs)
    End Sub

    '执行取消按钮
    Public Sub A7iDuD2BxoUngIbNb(ByVal e As Foxtable.ControlEventArgs)
        Dim btnCancel As WinForm.Button = e.Form.Controls("Btn_取消")
        btnCancel.PerformClick()
    End Sub

    '当前行与上一行交换类别和名称，并上移一行
    Public Sub AKLHHZUEJILIlUze8(ByVal e As Foxtable.ControlEventArgs)
        ' Position 0 is the top row, which has nothing above it. For example, with Position 3 the
        ' row at index 2 takes this row's 类别 and 名称 and the reverse, then Position becomes 2. Only
        ' these two columns move; every other column stays on its row.
        If OO_00oOO.CurrentTable.Position <> 0 Then
            Dim rowCur As Row = OO_00oOO.CurrentTable.Current
            Dim rowPrev As Row = OO_00oOO.CurrentTable.Rows(OO_00oOO.CurrentTable.Current.Index - 1)
            Dim strCategory As String = rowPrev("类别")
            Dim strName As String = rowPrev("名称")
            rowPrev("类别") = rowCur("类别")
            rowPrev("名称") = rowCur("名称")
            rowCur("类别") = strCategory
            rowCur("名称") = strName
            ' Moving the position keeps the moved values selected, so repeated clicks keep
            ' carrying the same pair of values upward.
            OO_00oOO.CurrentTable.Position = OO_00oOO.CurrentTable.Position - 1
        End If
    End Sub

#Region "打开网站"
    Public Sub Au6Sftyw6dNCly0mW(ByVal e As Foxtable.ControlEventArgs)
        ' Process.Open takes a fixed web address and Start hands it to the system, which opens it
        ' in the default browser.
        Dim p As New Foxtable.Process
        ' The host opens a URL in the default browser.
        p.Open("http://www.vendor.example/")      '非.exe的可执行文件，如.url,.rar,.doc,.mp3,.pdf等
        p.Start()
    End Sub

#End Region

#Region "友情链接"
    Public Sub AktqNxsgThyDpyNBu(ByVal e As Foxtable.ControlEventArgs)
        ' Works the same way as the website handler above, with a different fixed address.
        Dim p As New Foxtable.Process
        p.Open("http://www.partner.example")      '非.exe的可执行文件，如.url,.rar,.doc,.mp3,.pdf等
        p.Start()
    End Sub

#End Region

    Public Sub A5B0Z8zt6EOI7An5K(ByVal e As Foxtable.ControlMouseEventArgs)
        '设置首页下光标为手指
        System.Windows.Forms.Cursor.Current = Cursors.Hand   '设置鼠标的光标形状
    End Sub

#Region "文件名选择"
    Public Sub ATghINv0P8QRuHIwh(ByVal e As Foxtable.ControlEventArgs)
        ' The save dialog only picks a path and writes no file. Cancelling leaves Txt_数据库文件名
        ' unchanged.
        Dim dlgFile As System.Windows.Forms.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        dlgFile.Filter = "Access文件|*.mdb"   '目前只支持Access数据库
        If dlgFile.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            System.Windows.Forms.MessageBox.Show("你选择的是:" + dlgFile.FileName, "文件名提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            e.Form.Controls("Txt_数据库文件名").Value = dlgFile.FileName
        End If
    End Sub

#End Region

#Region "通讯录向下移动子节点"
    Public Sub APcSCOUd6bsgHQXw4(ByVal e As Foxtable.ControlEventArgs)
        Dim dr As Foxtable.DataRow
        Dim strExp As String
        Dim nodX, nodY As WinForm.TreeNode
        Dim tv As WinForm.TreeView = OO_00oOO.Forms("系统导航窗口").Controls("通讯录树")
        nodX = tv.SelectedNode    '获取单击的节点
        If nodX IsNot Nothing Then nodY = nodX.ParentNode  '获取当前节点的父节点
        ' The node must exist, have a parent, sit below the top level, and not be its parent's
        ' last child. For example, with 4 children the node at index 3 exits here.
        If nodX IsNot Nothing AndAlso nodY IsNot Nothing AndAlso nodX.Level > 0 AndAlso nodX.Index < nodY.Nodes.Count - 1 Then
            nodX.MoveDown()
        Else
            Exit Sub
        End If
        tv.Select()    '必须调用一下Select() 焦点才会在WinForm.TreeView控件上
        '更新通讯录的节点索引
        Dim n As Foxtable.WinForm.TreeNode
        If nodY IsNot Nothing Then
            ' Each node's Name holds its 节点编号 as a number. Nodes with an empty Name are skipped,
            ' and every remaining node gets its current Index written to 节点索引 in its 通讯录 row.
            For Each n In nodY.AllNodes
                If n.Name > "" Then
                    strExp = "[节点编号] = " & CInt(n.Name)
                    dr = OO_00oOO.DataTables("通讯录").Find(strExp, "", 0)
                    If dr IsNot Nothing Then
                        dr("节点索引") = n.Index
                    Else
                        ' A missing row is reported and logged, and the loop goes on with the
                        ' remaining nodes.
                        System.Windows.Forms.MessageBox.Show("没有找到" & strExp)
                        '写入系统开发日志
                        OO_00oOO.Functions.Execute("系统开发日志", 1, "通讯录向下移动", "没有找到" & strExp)
                    End If
                End If
            Next
        End If
        ' Reached only after a successful move. It saves the index changes made in the loop above.
        OO_00oOO.DataTables("通讯录").Save()
    End Sub

#End Region

    '值不为空时，执行数据筛选和数据统计
    Public Sub AQ8YiKFz73v9vpopn(ByVal e As Foxtable.ControlEventArgs)
        ' Clearing the control to Nothing triggers neither button.
        If e.Sender.Value IsNot Nothing Then
            Dim btnFilter As WinForm.Button = e.Form.Controls("Btn_数据筛选")
            Dim btnCount As WinForm.Button = e.Form.Controls("Btn_数据统计")
            e.Form.StopRedraw()
            btnFilter.PerformClick()
            btnCount.PerformClick()
            e.Form.ResumeRedraw()
        End If
    End Sub

#Region "向上移动子节点"
    Public Sub ACyo9SNX18UPxUMiZ(ByVal e As Foxtable.ControlEventArgs)
        Dim tv As WinForm.TreeView
        tv = e.Form.Controls("Trv_列宽设置目录表")
        Dim nodX, nodY As WinForm.TreeNode
        nodX = tv.SelectedNode    '获取单击的节点
        If nodX IsNot Nothing Then nodY = nodX.ParentNode  '获取当前节点的父节点
        ' Index 0 is already first among its siblings, so only a node at index 1 or higher moves
        ' up.
        If nodX IsNot Nothing AndAlso nodY IsNot Nothing AndAlso nodX.Level > 0 AndAlso nodX.Index > 0 Then  '通讯册层，第1层不能移动，第2个索引开始
            nodX.MoveUp()
        Else
            Exit Sub
        End If
        '更新表的节点索引
        Dim n As Foxtable.WinForm.TreeNode
        If nodY IsNot Nothing Then
            For Each n In nodY.AllNodes
                ' Each node's text is matched against 表名称, and the node's new Index goes to 节点索引.
                ' Single quotes are doubled so the literal stays valid; for example, O'Neil
                ' becomes 'O''Neil'.
                OO_00oOO.DataTables("表列宽设置").SQLReplaceFor("节点索引", n.Index, "[表名称] = '" & n.Text.Replace("'", "''") & "'")
            Next
        End If
    End Sub

#End Region

    '执行保存按钮
    Public Sub AGtztwV6gfEPhMp2V(ByVal e As Foxtable.ControlEventArgs)
        Dim btnSave As WinForm.Button = e.Form.Controls("保存")
        btnSave.PerformClick()
    End Sub

#Region "账户名称窗口"

    '窗口的Form的Load事件
    Public Sub A8HR4TewG2b6wsTzr(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitWin1").SplitterDistance = 60
        Dim lv As WinForm.ListView
        lv = e.Form.Controls("LstViewAccount")
        lv.StopRedraw()
        lv.Groups.Clear()
        lv.Rows.Clear()
        lv.Images.Clear()
        lv.View = View.Details  '设置数据显示在ColumnHeader标题下
        lv.GridLines = True     '显示数据行网格
        '对分组中的货币类型赋值（根据分组词典生成分组）
        Dim strValue As String
        ' Any load filter is cleared and the table fully reloaded, so the ListView below shows
        ' every account, not a filtered subset.
        If OO_00oOO.DataTables("账户名称").LoadFilter > "" Then  '如果设置了加载筛选，需要重新加载（为了下面的分组能列出全部货币类型）
            OO_00oOO.DataTables("账户名称").LoadFilter = ""
            OO_00oOO.DataTables("账户名称").Load(True)  'Load第一个参数是重新加载
        End If
        ' One group is added per 名称 in 词典 under category 基本账户. Later, each row is put in the group
        ' named by its own 基本账户 value.
        For Each strValue In OO_00oOO.DataTables("词典").SQLGetValues("名称", "[类别]='基本账户'", "_SortKey")
            Dim grp As WinForm.ListViewGroup = lv.Groups.Add
            grp.Name = strValue          '设置分组的名称
            grp.Text = strValue          '设置分组的显示文本
        Next

        '动态获取配置表中账户名称“显隐”为True列,所在行的列名和列标题
        Dim sqlComm As SQLCommand = New SQLCommand
        ' The column set is read straight from the connection named in the AppDBConnectName
        ' variable. The _SortKey order fixes the column order.
        sqlComm.ConnectionName = OO_00oOO.Vars.Var("AppDBConnectName")
        sqlComm.CommandText = "Select * from {表列宽设置} Where [表名称]='账户名称' Order By [_SortKey]"
        Dim dt As Foxtable.DataTable = sqlComm.ExecuteReader()
        Dim curValue As String = ""
        Dim dr As Foxtable.DataRow
        For Each dr In dt.DataRows
            ' Only settings rows whose 显隐 is True become columns, and their 列名 is also each
            ' column's Name.
            If dr("显隐") = True Then
                Dim colShow As WinForm.ListViewColumn = lv.Columns.Add
                colShow.Text = dr("列标题")     '列标题
                colShow.Name = dr("列名")       '列名
                colShow.Width = dr("宽度")      '宽度
            End If
        Next

        '添加数据到ListView中
        Dim drName As Foxtable.DataRow
        For Each drName In OO_00oOO.DataTables("账户名称").DataRows
            Dim lsvRow As WinForm.ListViewRow = lv.Rows.Add
            '必须采用内嵌循环条件添加为显示列的赋值
            For Each dr In dt.DataRows
                If dr("显隐") = True Then
                    Select Case dr("列名")
                        Case "初始金额", "当前金额"
                            ' "C" applies the current culture's currency format to the amount
                            ' columns. Time columns get a fixed pattern such as 2024年01月05日
                            ' 09:30:00.
                            lsvRow(dr("列名")) = Format(drName.Item(dr("列名")), "C")
                        Case "创建时间", "更新时间"
                            lsvRow(dr("列名")) = Format(drName.Item(dr("列名")), "yyyy年MM月dd日 HH:mm:ss")
                        Case Else
                            lsvRow(dr("列名")) = drName.Item(dr("列名"))
                    End Select
                End If
            Next
            ' The source DataRow is kept in Tag so other handlers can reach the row from a
            ' ListView item.
            lsvRow.Tag = drName   '数据行赋值给表行的Tag属性，便于后面使用。
            lsvRow.Group = drName("基本账户")   '设置分组
        Next
        lv.Columns("初始金额").TextAlign = HorizontalAlignment.Right
        lv.Columns("当前金额").TextAlign = HorizontalAlignment.Right
        ' Table editing and the detail fields start disabled, so the window opens read-only.
        OO_00oOO.Tables("账户名称").AllowEdit = False  '取消全窗口范围内直接编辑
        e.Form.Controls("Txt_初始金额").Enabled = False
        e.Form.Controls("Txt_当前金额").Enabled = False
        e.Form.Controls("Txt_账户名称").Enabled = False
        e.Form.Controls("Comb_基本账户").Enabled = False
        e.Form.Controls("Comb_账户币种").Enabled = False
        e.Form.Controls("Txt_备注").Enabled = False

        '设置单位
        Dim txtOld, txtValue As WinForm.TextBox
        txtOld = e.Form.Controls("Txt_初始金额")
        txtValue = e.Form.Controls("Txt_当前金额")
        '在txtValue对象的储存单元格的格式属性设置
        txtOld.FormatString = "C"
        txtValue.FormatString = "C"
        ' Redraw resumes only after all groups, columns and rows are in place.
        lv.ResumeRedraw()

        '确保默认情况下放在第一个选行
        If lv.Rows.Count > 0 Then
            lv.Rows(0).Selected = True  '选定行
        End If

    End Sub

#End Region

    '显示版本号
    Public Sub ARByfYwfVBpxBdfi6(ByVal e As Foxtable.FormEventArgs)
        Dim lblVersion As WinForm.Label = e.Form.Controls("LblVersion")
        ' The label reads AppVersion, a space, then SoftVersion.
        lblVersion.Text = OO_00oOO.Vars.Var("AppVersion") & " " & OO_00oOO.Vars.Var("SoftVersion")
    End Sub

    '按向下键时打开下拉列表，并选定第一项
    Public Sub Af5u9jEAGjqhVUx7P(ByVal e As Foxtable.ControlKeyEventArgs)
        ' The Down key opens the list. It selects the first item only when there are items; an
        ' empty list just opens.
        If e.KeyCode = Keys.Down Then
            e.Sender.OpenDropDown()
            If e.Sender.Items.Count > 0 Then
                e.Sender.SelectedIndex = 0
            End If
        End If
    End Sub

#Region "打印"
    Public Sub ADsC4JbgLqmjtX3K1(ByVal e As Foxtable.ControlEventArgs)
        Dim ch As WinForm.Chart = e.Form.Controls("ChartCount")
        ch.Print(True, True)
    End Sub
#End Region

    '在列宽设置目录树上单击右键时显示弹出菜单
    Public Sub ATH1p5SWs2RJlbcHx(ByVal e As Foxtable.ControlMouseEventArgs)
        Dim nod As WinForm.TreeNode
        Dim tv As WinForm.TreeView = e.Form.Controls("Trv_列宽设置目录表")
        nod = tv.SelectedNode
        ' Without a selected node, no right-click menu appears.
        If nod Is Nothing Then
        ElseIf e.Button = MouseButtons.Right Then
            Dim blnFound As Boolean = False
            ' The menu is found by name before the Items lookup, so a missing menu ends the
            ' handler quietly.
            For Each cm As RibbonMenu.ContextMenu In OO_00oOO.ContextMenus
                If cm.Name = "列表宽弹出菜单" Then
                    blnFound = True
                    Exit For
                End If
            Next
            If Not blnFound Then
                Exit Sub
            End If
            ' X and Y come from the mouse event, so the menu opens at the click point on the tree.
            OO_00oOO.ContextMenus.Items("列表宽弹出菜单").Show(e.Sender, e.X, e.Y)
        End If
    End Sub

    '打开数据源管理窗口
    Public Sub AC1mY9Hj9W18wvPPe(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("数据源管理窗口").Open()
    End Sub

    '当前行与下一行交换类别和名称，并下移一行
    Public Sub AigkSkNYjSrbmMIAH(ByVal e As Foxtable.ControlEventArgs)
        ' The last row has no row below it. For example, with 5 rows Position 4 does nothing,
        ' while Position 2 swaps 类别 and 名称 with row 3 and moves to 3.
        If OO_00oOO.CurrentTable.Position <> OO_00oOO.CurrentTable.Rows.Count - 1 Then
            Dim rowCur As Row = OO_00oOO.CurrentTable.Current
            Dim rowNext As Row = OO_00oOO.CurrentTable.Rows(OO_00oOO.CurrentTable.Current.Index + 1)
            Dim strCategory As String = rowNext("类别")
            Dim strName As String = rowNext("名称")
            rowNext("类别") = rowCur("类别")
            rowNext("名称") = rowCur("名称")
            rowCur("类别") = strCategory
            rowCur("名称") = strName
            OO_00oOO.CurrentTable.Position = OO_00oOO.CurrentTable.Position + 1
        End If
    End Sub

#Region "列宽筛选"
    Public Sub Alyq5lu413eTZM5gS(ByVal e As Foxtable.ControlEventArgs)
        ' Unlike the value-change handler, this runs filter then count without checking any value.
        e.Form.StopRedraw()     '停止整个窗口的重绘
        Dim btn1, btn2 As WinForm.Button
        btn1 = e.Form.Controls("Btn_数据筛选")
        btn2 = e.Form.Controls("Btn_数据统计")
        btn1.PerformClick()
        btn2.PerformClick()
        e.Form.ResumeRedraw()  '重新允许所有控件的重绘
    End Sub

#End Region

#Region "设置窗体的最小允许宽度"
    Public Sub AIycSuJLnYUQmE4cr(ByVal e As Foxtable.FormEventArgs)
        '设置“数据统计分析”窗口停靠的最小宽度
        Dim ctrl As Object = e.Form.Panel.Parent.Parent
        ' Widths under 260 are raised to 260; for example, 200 becomes 260 and 300 is left as is.
        If ctrl.Parent.Width < 260 Then
            ctrl.Parent.Width = 260
        End If
    End Sub

#End Region

    '按当前页签筛选对应的系统词典表
    Public Sub AGqyH5LnhwI63Hrnb(ByVal e As Foxtable.ControlEventArgs)
        Dim tpg As WinForm.TabControl = e.Form.Controls("Tab_页签")
        Dim strFilter As String
        ' The selected tab's text picks both the table and the filter value. For example, a tab
        ' named 收入 filters table 系统词典_收入 to 类别 = '收入'.
        strFilter = tpg.SelectedPage.Text
        OO_00oOO.Tables("系统词典_" & strFilter).Filter = "类别 = '" & strFilter & "'"
    End Sub

#Region "打印"
    ''' <summary>
    ''' Same as the other print handler: it prints the chart named ChartCount.
    ''' </summary>
    Public Sub AAkxNSlE0sjTbdMu3(ByVal e As Foxtable.ControlEventArgs)
        Dim ch As WinForm.Chart = e.Form.Controls("ChartCount")
        ch.Print(True, True)
    End Sub
#End Region

    '打开货币类型管理窗口
    Public Sub A3rV5xCr2YOcN1oAN(ByVal e As Foxtable.ControlEventArgs)
        Dim frm As Foxtable.WinForm.Form = OO_00oOO.Forms("货币类型管理")
        '打开窗口
        frm.Open()
        ' ListMode and the theme are set after Open. Show then displays the form.
        OO_00oOO.Tables("货币类型").ListMode = True  '窗口打开后设置
        frm.SetTheme(OO_00oOO.Vars.Var("AppVisualStyle"))
        OO_00oOO.Functions.Execute("设置表格样式", "货币类型")
        frm.Show()       '显示窗口
        ' Making 货币类型 the main table points main-window commands at it while the window is open.
        OO_00oOO.MainTable = OO_00oOO.Tables("货币类型")
    End Sub

End Module
