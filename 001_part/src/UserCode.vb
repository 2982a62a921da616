' Event handlers for a table-based desktop application's forms, each bound to a control or form
' event and reached only through the event arguments it is given. Most of them act on named tables
' through the global Tables and DataTables collections and on controls looked up by name on
' e.Form, so a renamed control or table fails only when its handler runs. Several form-load
' handlers build a column layout from rows of the {表列宽设置} table, loaded through the connection
' named in Vars. Other shared state comes from Vars entries such as SoftVersion and g_EditFlag,
' which must be set before the matching form opens. Option Compare Text makes every string
' comparison here, including those version checks, case-insensitive.
Option Compare Text

Imports C1.Win.C1Command
Imports C1.Win.C1FlexGrid
Imports Foxtable
Imports Foxtable.Data
Imports Foxtable.DL
Imports Foxtable.IO
Imports Foxtable.Event
Imports Foxtable.WinForm
Imports System.Drawing.Image
Imports System.IO.Path
Imports System.Media
Imports System.Security.Cryptography

Partial Public Module UserCode
#Region "货币类型表"
    '************货币类型表事件******************
    ' 功能：货币类型表事件
    '**************************
    Public Sub Az3FCqXKzJa9m62Dm(ByVal e As Foxtable.ControlEventArgs)
        ' Cancelling edits: RejectChanges drops unsaved row changes first, then the add, edit and
        ' delete buttons come back while confirm and cancel hide, so the form returns to browse
        ' mode.
        Dim tableName As String = "货币类型"
        '---放弃未保存的修改
        DataTables(tableName).RejectChanges()
        '---设置按钮
        e.Form.Controls("Btn_增加").Visible = True
        e.Form.Controls("Btn_修改").Visible = True
        e.Form.Controls("Btn_删除").Visible = True
        e.Form.Controls("Btn_确定").Visible = False
        e.Form.Controls("Btn_取消").Visible = False
        '---设置输入框
        e.Form.Controls("Txt_货币名称").Enabled = False
        e.Form.Controls("Txt_货币代码").Enabled = False
        e.Form.Controls("Txt_汇率").Enabled = False
        e.Form.Controls("Txt_创建时间").Enabled = False
        e.Form.Controls("Txt_更新时间").Enabled = False
        '---表不能编辑
        tables(tableName).AllowEdit = False
        '---设置列表
        e.Form.Controls("Tbl_货币类型").Enabled = True
        ' Focus goes back to the list so keyboard navigation picks rows straight away.
        e.Form.Controls("Tbl_货币类型").Select()
    End Sub
#End Region

#Region "行政区域查询"
    '************行政区域查询事件******************
    ' 功能：行政区域查询事件：输入省份，自动下拉
    '**************************
    Public Sub Akm2TIBd7EhWpx1jw(ByVal e As Foxtable.ControlEventArgs)
        Dim tableName, filterStr As String
        Dim combo_省 As ComboBox
        tableName = "行政区域"
        combo_省 = e.Form.Controls("Comb_家庭地址省")
        ' Loads 行政区域 on first use with an empty LoadFilter, so every province row is available
        ' before any list is built.
        If Not DataTables.Contains(tableName) Then
            DataTables.Load(tableName)
            DataTables(tableName).LoadFilter = ""
            DataTables(tableName).Load()
        End If
        ' An empty text restores the full province list; otherwise the typed text narrows it.
        If e.Sender.Text = "" Then
            combo_省.Items.Clear()
            combo_省.ComboList = DataTables("行政区域").GetComboListString(“省”, "","_Identify") '默认不过滤
        Else
            '---判断是否为中文
            If Functions.Execute("中文字母判断", e.Sender.Text) = True Then
                filterStr = "[省]  Like  '%" & Replace(e.Sender.Text, "'", "''") & "%'"
            Else
                filterStr = "[省拼音首字母]  Like  '%" & Replace(ChinesFunctions.GetPY(e.Sender.Text, True), "'", "''") & "%'"
            End If
            combo_省.Items.Clear()
            combo_省.ComboList = DataTables("行政区域").GetComboListString("省", filterStr, "_Identify")  '按省份过滤
        End If
    End Sub

    Public Sub Az2jE4VACXwpAuK19(ByVal e As Foxtable.ControlEventArgs)
        Dim tableName As String
        Dim combo_公司地址省, combo_家庭地址省 As ComboBox
        tableName = "行政区域"
        combo_公司地址省 = e.Form.Controls("Comb_公司地址省")
        combo_家庭地址省 = e.Form.Controls("Comb_家庭地址省")
        ' On first load both province boxes get the full list at once; on later calls only the
        ' home box is touched.
        If Not DataTables.Contains(tableName) Then
            DataTables.Load(tableName)
            DataTables(tableName).LoadFilter = ""
            DataTables(tableName).Load()
            combo_公司地址省.ComboList = DataTables("行政区域").GetComboListString(“省”, "", "_Identify") '默认不过滤
            combo_家庭地址省.ComboList = DataTables("行政区域").GetComboListString(“省”, "", "_Identify")
        Else
            ' Once the table is loaded, this box's list is rebuilt only when nothing is selected, so
            ' an existing choice is kept (the company box's own handler does the same for it).
            If combo_家庭地址省.Value Is Nothing Then '采用Nothing对象
                combo_家庭地址省.Items.Clear()
                combo_家庭地址省.ComboList = DataTables("行政区域").GetComboListString(“省”, "", "_Identify")
            End If
        End If
    End Sub

#End Region

#Region "订单下拉"
    '************订单下拉事件******************
    ' 功能：设置单元格下拉框下拉事件，保证列表一直都在
    '**************************
    Public Sub A7qzS8zv839bGjl9L(ByVal e As Foxtable.ControlKeyEventArgs)
        ' Only the Down arrow acts: it opens the list and, when items exist, selects the first so
        ' the choice is highlighted at once.
        If e.KeyCode = Keys.Down Then
            e.Sender.OpenDropDown()
            If e.Sender.Items.Count > 0 Then
                e.Sender.SelectedIndex = 0
            End If
        End If
    End Sub
#End Region

#Region "表格管理"
    '************表格管理事件******************
    ' 功能：表格管理事件
    '**************************
    Public Sub AIgRRlZUbWD8w2OZ5(ByVal e As Foxtable.ControlEventArgs)
        ' Opens the user menu and the main form with table captions visible; the 账户资金流动明细 handler
        ' turns captions off again.
        Syscmd.Project.OpenUserMenu()
        BaseMainForm.Show()
        TableCaptionVisible = True
    End Sub
#End Region

#Region "通讯录"
    '************通讯录表事件******************
    ' 功能：通讯录表事件
    '**************************
    Public Sub AJ0w6MCot7QwJumpj(ByVal e As Foxtable.FormEventArgs)
        Dim cmd As New SQLCommand
        cmd.ConnectionName = CStr(Vars.Var("AppDBConnectName"))
        cmd.CommandText = "Select * from {表列宽设置} Where [表名称]='通讯录' Order By [_SortKey]"
        Dim ColTable As DataTable
        ColTable = cmd.ExecuteReader
        ' The layout string is alternating name|width pairs led by a fixed 节点类型 column of width
        ' 25. With rows A(80, shown), B(hidden), C(100, shown) it grows to 节点类型|25|A|80|C|100|
        ' before trimming.
        Dim ColInfo As String = "节点类型|25|"
        For Each cdr As DataRow In ColTable.DataRows()
            If cdr("显隐") = True Then
                ColInfo = ColInfo & cdr("列名") & "|" & cdr("宽度") & "|"
            End If
        Next
        ' Trim removes the trailing pipe left by the loop, giving 节点类型|25|A|80|C|100.
        ColInfo = ColInfo.Trim("|")
        Dim txt_创建日期, txt_更新日期 As TextBox
        txt_创建日期 = e.Form.Controls("Txt_创建日期")
        txt_更新日期 = e.Form.Controls("Txt_更新日期")
        txt_创建日期.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        txt_更新日期.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        ' Tab and grid borders are removed so the grid sits flush inside the page.
        e.Form.Controls("Tab_通讯录页面").BaseControl.BorderStyle = BorderStyle.None
        e.Form.Controls("Tbl_通讯录表").BaseControl.BorderStyle = BorderStyle.None
        tables("通讯录").SetColVisibleWidth(ColInfo)
        tables("通讯录").ExtendLastCol = True
        ' ListMode and ExtendLastCol are set after the widths, so the last visible column
        ' stretches to fill the grid.
        tables("通讯录").ListMode = True
        Functions.Execute("设置表格样式", "通讯录")
    End Sub
#End Region

#Region "家庭成员表"
    '************家庭成员表事件******************
    ' 功能：家庭成员表事件
    '**************************
    Public Sub AN7THyQ28i54HzKYA(ByVal e As Foxtable.ControlKeyEventArgs)
        ' Writes the control's value to its bound field on each key event, so the row updates
        ' without waiting for focus to leave.
        e.Sender.WriteValue()
    End Sub

    Public Sub AiIkiTiu4PxqAAqDQ(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitWin1").SplitterDistance = 60 '---设置分割
        Dim mytable As String = "家庭成员"
        tables(mytable).DataTable.SysStyles("EmptyArea").BackColor = Color.Transparent
        ' Any leftover load filter is cleared and the table reloaded, so the form always opens on
        ' every family-member row.
        If DataTables(mytable).LoadFilter > "" Then
            DataTables(mytable).LoadFilter = ""
            DataTables(mytable).Load()
        End If
        Dim cmd As New SQLCommand
        cmd.ConnectionName = CStr(Vars.Var("AppDBConnectName"))
        cmd.CommandText = "Select * from {表列宽设置} Where [表名称]='家庭成员' Order By [_SortKey]"
        Dim ColTable As DataTable
        ColTable = cmd.ExecuteReader
        ' Unlike the 通讯录 layout, there is no fixed leading column; if no row is marked visible the
        ' string stays empty.
        Dim ColInfo As String = ""
        For Each cdr As DataRow In ColTable.DataRows()
            If cdr("显隐") = True Then
                ColInfo = ColInfo & cdr("列名") & "|" & cdr("宽度") & "|"
            End If
        Next
        ColInfo = ColInfo.Trim("|")
        tables(mytable).SetColVisibleWidth(ColInfo)
        tables(mytable).ExtendLastCol = True

        e.Form.Controls("Tbl_家庭成员").Select()
        ' Detail inputs start disabled so the form opens in browse mode.
        e.Form.Controls("Txt_家庭成员").Enabled = False
        e.Form.Controls("Txt_备注").Enabled = False
        e.Form.Controls("Comb_性别").Enabled = False
        e.Form.Controls("DatePk_生日").Enabled = False
        e.Form.Controls("Txt_创建时间").Enabled = False
        e.Form.Controls("Txt_更新时间").Enabled = False

        Dim txt_创建时间, txt_更新时间 As TextBox
        txt_创建时间 = e.Form.Controls("Txt_创建时间")
        txt_更新时间 = e.Form.Controls("Txt_更新时间")
        txt_创建时间.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        txt_更新时间.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        ' Column formats are set on the DataTable as well as the text boxes, so grid and detail
        ' boxes show the same pattern.
        tables(mytable).DataTable.DataCols("创建时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        tables(mytable).DataTable.DataCols("更新时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        tables(mytable).DataTable.DataCols("生日").SetFormat("yyyy年MM月dd日")
    End Sub
#End Region

#Region "流水账"
    '************流水账事件******************
    ' 功能：流水账事件
    '**************************
    Public Sub AII9daVWPGiajOpbd(ByVal e As Foxtable.FormEventArgs)
        '---默认为最近一个月
        e.Form.Controls("SplitWin1").SplitterDistance = 60 '---设置分割
        Dim datepk1 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("DatePk_开始日期")
        Dim datepk2 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("DatePk_结束日期")
        ' The default range ends today and starts 31 days earlier.
        datepk2.Value = Date.Today
        datepk1.Value = Date.Today.AddDays(-31)
        '-----设置表格
        Dim mytable As String = "流水账"
        ' Redraw is paused while several column formats change and resumed afterwards, so the grid
        ' repaints once.
        Tables(mytable).StopRedraw()
        '---设置日期格式
        Tables(mytable).DataTable.DataCols("发生日期").SetFormat("yyyy年MM月dd日")
        Tables(mytable).DataTable.DataCols("记账时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        Tables(mytable).DataTable.DataCols("更新时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        ' Income and expense columns use the currency format C.
        Tables(mytable).DataTable.DataCols("收入").SetFormat("C")
        Tables(mytable).DataTable.DataCols("支出").SetFormat("C")
        Tables(mytable).ResumeRedraw()
    End Sub
    Public Sub AiKG9KMZpTekBgBp8(ByVal e As Foxtable.ControlEventArgs)

    End Sub
#End Region

#Region "收入支出类型列表"
    '************收入支出类型列表能事件******************
    ' 功能：收入支出类型列表事件：当有记录选中时，同时定位记录
    '**************************
    Public Sub AuraDTMRZGuvemeuZ(ByVal e As Foxtable.ListViewRowEventArgs)
        Dim tableName As String
        Dim dr As DataRow
        tableName = "收入支出类型"
        Dim listview As ListView = e.Form.Controls("LstView_收入支出类型")
        Dim lv As ListViewRow
        lv = listview.Current
        ' With no current item there is no row to find, so the handler stops.
        If lv Is Nothing Then
            Return
        End If
        Dim Position As Integer
        dr = lv.Tag
        ' The list item's Tag holds the DataRow; only a non-negative position moves the table, so
        ' a row absent from the current view leaves the position unchanged.
        Position = Tables(tableName).FindRow(dr) '定位
        If Position >= 0 Then
            Tables(tableName).Position = Position
        End If
    End Sub
#End Region

#Region "账户资金流动明细"
    '************账户资金流动明细事件******************
    ' 功能：账户资金流动明细事件
    '**************************
    Public Sub AesCCtRFrjHlEKpl2(ByVal e As Foxtable.ControlEventArgs)
        ' Hides table captions for this form; the 表格管理 handler turns them back on.
        Foxtable.TableCaptionVisible = False
    End Sub
#End Region

#Region "数据库备份设置事件"
    '************数据库信息表事件******************
    ' 功能：数据库信息表事件，点击表窗体执行。有两种状态设置（数据库信息是否为空）
    '状态1：新建状态
    '状态2：编辑状态
    '**************************
    Public Sub AenvxqIZ3eYTyrq0P(ByVal e As Foxtable.FormEventArgs)
        Dim Txt_数据源名称, Txt_数据库名, Txt_数据库用户名, Txt_数据库密码, Txt_数据库备份目录, Txt_用户名, Txt_用户密码, Txt_数据库版本 As TextBox
        Dim DatePk_创建日期, DatePk_修改日期, DatePk_最后访问日期 As DateTimePicker
        Dim Comb_数据源类型 As ComboBox
        Const mytable = "数据库信息表"
        Dim sv As Object
        Txt_数据源名称 = e.Form.Controls("Txt_数据源名称")
        Comb_数据源类型 = e.Form.Controls("Comb_数据源类型")
        Txt_数据库名 = e.Form.Controls("Txt_数据库名")
        Txt_数据库用户名 = e.Form.Controls("Txt_数据库用户名")
        Txt_数据库密码 = e.Form.Controls("Txt_数据库密码")
        Txt_数据库备份目录 = e.Form.Controls("Txt_数据库备份目录")
        Txt_用户名 = e.Form.Controls("Txt_用户名")
        Txt_用户密码 = e.Form.Controls("Txt_用户密码")
        DatePk_创建日期 = e.Form.Controls("Date_Create")
        DatePk_修改日期 = e.Form.Controls("Date_Update")
        DatePk_最后访问日期 = e.Form.Controls("Date_Access")
        Txt_数据库版本 = e.Form.Controls("Txt_数据库版本")
        '---控制不同版本下拉选项
        sv = Vars.Var("SoftVersion")
        ' Only 企业版 offers three source types; 个人版, 标准版, an empty value or any other value all
        ' offer Access only.
        If sv = "个人版" Then
            Comb_数据源类型.ComboList = "Access数据库"
        ElseIf sv = "标准版" Then
            Comb_数据源类型.ComboList = "Access数据库"
        ElseIf sv = "企业版" Then
            Comb_数据源类型.ComboList = "Access数据库|MSSQL数据库|Oracle数据库"
        Else '为空时，默认版本
            Comb_数据源类型.ComboList = "Access数据库"
        End If
        ' Any value other than 1 or 2 leaves every field as it is and only moves focus to the
        ' source-name box.
        Select Case Vars.Var("g_EditFlag") '查看数值
            Case 1
                Comb_数据源类型.Value = "请选择数据源库类型" '初始化
                ' For a new record the fields are blanked, the user name is preset to Admin and
                ' all three dates are set to now.
                Txt_数据库密码.ReadOnly = 2
                Txt_数据库名.Value = ""
                Txt_数据库密码.Value = ""
                Txt_数据库用户名.Value = "Admin"
                ' The version box is filled from the DBVersion entry in Vars.
                Txt_数据库版本.Value = Vars.Var("DBVersion") '默认版本版本号
                Txt_用户名.Value = ""
                Txt_用户密码.Value = ""
                DatePk_创建日期.Value = Now
                DatePk_修改日期.Value = Now
                DatePk_最后访问日期.Value = Now
            Case 2
                '---将表当前行信息动态加载到控件上来
                Txt_数据源名称.Value = Tables(mytable).Current("数据源名称")
                Txt_数据库名.Value = Tables(mytable).Current("数据库名")
                Txt_数据库密码.Value = Tables(mytable).Current("数据库密码")
                Txt_数据库用户名.Value = Tables(mytable).Current("数据库用户名")
                Txt_数据库版本.Value = Tables(mytable).Current("数据库版本")
                Txt_数据库备份目录.Value = Tables(mytable).Current("数据库备份目录")
                Txt_用户名.Value = Tables(mytable).Current("用户名")
                Txt_用户密码.Value = Tables(mytable).Current("用户密码")
                Txt_用户密码.ReadOnly = 1
                DatePk_创建日期.Value = Tables(mytable).Current("创建日期")
                DatePk_修改日期.Value = Tables(mytable).Current("修改日期")
                DatePk_最后访问日期.Value = Tables(mytable).Current("最后访问日期")
                '---数据库类型
                Select Case Tables(mytable).Current("数据源类型")
                    Case 1
                        Comb_数据源类型.Value = "Access数据库"
                        Txt_数据库密码.ReadOnly = 1
                    Case 2
                        Comb_数据源类型.Value = "MSSQL数据库"
                        Txt_数据库密码.ReadOnly = 2
                    Case 3
                        Comb_数据源类型.Value = "Oracle数据库"
                        Txt_数据库密码.ReadOnly = 2
                End Select
        End Select
        Txt_数据源名称.Select()
    End Sub
#End Region

#Region "关闭窗体"
    '************关闭窗体事件******************
    ' 功能：关闭窗体事件
    '**************************
    Public Sub AKDxQeNdAD9lZExH4(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub
#End Region

#Region "QQ"
    '************QQ事件******************
    ' 功能：QQ事件
    '**************************
    Public Sub AnW4y9YCpqNIKEzS9(ByVal e As Foxtable.ControlEventArgs)
        Dim p As New Foxtable.Process
        p.Open("tencent://message/?uin=" & e.Sender.Text)
        p.Start()
    End Sub

    ''' <summary>
    ''' Same link-opening behaviour as the handler above, bound to a second control.
    ''' </summary>
    Public Sub AAmmWaAe2n8uxkoAg(ByVal e As Foxtable.ControlEventArgs)
        Dim p As New Foxtable.Process
        p.Open("tencent://message/?uin=" & e.Sender.Text)
        p.Start()
    End Sub

    Public Sub AKFNiYO1ydPn7r9Jn(ByVal e As Foxtable.ControlMouseEventArgs)
        ' Shows a hand cursor while the pointer is over the linked control.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Hand
    End Sub

#End Region

#Region "收支汇总明细导出PDF"
    '************汇总明细导出PDF事件******************
    ' 功能：汇总明细导出PDF事件
    '**************************
    Public Sub A2cEEISXIAhtEa0Xa(ByVal e As Foxtable.ControlEventArgs)
        Dim tableName As String = "收支汇总明细_Tbl_收入支出"
        Dim datepk_开始日期 As DateTimePicker = e.Form.Controls("DatePk_开始日期")
        Dim datepk_结束日期 As DateTimePicker = e.Form.Controls("DatePk_结束日期")
        '---设置打印信息
        With tables(tableName).PrintInfo '获取打印信息对象
            .Title = "账户资金流动明细"
            ' The subtitle is the start and end dates joined by two dashes, each written as
            ' yyyy年MM月dd日.
            .SubTitle = Format(datepk_开始日期.Value, "yyyy年MM月dd日") & "--" & Format(datepk_结束日期.Value, "yyyy年MM月dd日")
            .PageFooter = "第[PageNo]页,共[PageCount]页"
            .PageFooterLine = True
            .LandScape = True
            ' Landscape A4 with FitIntoPage scales the wide detail grid onto the page width.
            .PaperKind = Printing.PaperKind.A4
            .FitIntoPage = True
        End With
        '---默认调用程序
        Dim mysavefile As New SaveFileDialog
        mysavefile.Filter = "Adobe PDF 文件(*.pdf)|*.pdf" '设置导出PDF文件
        ' Print settings are applied before the dialog appears; cancelling leaves them set but
        ' writes no file.
        If mysavefile.ShowDialog = DialogResult.OK Then
            tables(tableName).SavePDF(mysavefile.FileName)
            ' After saving, the PDF is opened with the system's default handler for the file.
            Dim p As New Process
            p.Open(mysavefile.FileName)
            p.Start()
        End If
    End Sub
#End Region

End Module
