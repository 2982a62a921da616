' Event handlers for forms built on Foxtable: each Sub receives a control, form or key event
' argument and works on controls of e.Form or on tables reached through OO_00oOO. Several handlers
' run other handlers by calling PerformClick on form buttons, so the order of those calls is the
' order the target handlers run. Form-load handlers set splitter sizes, date ranges, column
' formats and grid colors between StopRedraw and ResumeRedraw, and pass the table name to the
' shared function "设置表格样式". Lookups reload the "词典" and "行政区域" tables with an empty LoadFilter
' before building combo lists from them.
Option Compare Text
Imports C1.Win.C1FlexGrid
Imports System.Drawing
Imports Foxtable

Partial Public Module UserCode

    Public Sub AKNFiOnZDx7QEb95q(ByVal e As Foxtable.ControlEventArgs)
        '工作表下拉列表读取

        Dim fm As Foxtable.WinForm.Form = e.Form

        ' Only a non-empty path opens a workbook; otherwise the sheet list keeps its current
        ' items.
        If fm.Controls("Txt_导入文件").Value > "" Then

            ' The list is cleared and then refilled with the sheet names in workbook order, index
            ' 0 to Count - 1, so it mirrors the chosen file exactly.
            Dim b As New Foxtable.XLS.Book(CStr(fm.Controls("Txt_导入文件").Value))

            e.Sender.Items.Clear()
            For i As Integer = 0 To b.Sheets.Count - 1
                e.Sender.Items.Add(b.Sheets(i).Name)
            Next

        End If

    End Sub

    Public Sub AjG2mZiWvGWsjCf1O(ByVal e As Foxtable.ControlEventArgs)
        '系统导航窗口
        OO_00oOO.Forms("系统导航窗口").Show(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Public Sub A4ZPFSygDfd9PlIqo(ByVal e As Foxtable.FormEventArgs)
        '系统词典窗体载入
        Dim tab As Foxtable.WinForm.TabControl = CType(e.Form.Controls("Tab_页签"), Foxtable.WinForm.TabControl)

        Dim tableName As String = "词典"
        ' A dictionary table left with a load filter would hold only part of its rows, so the
        ' filter is cleared and the table reloaded; with no filter set, nothing is reloaded.
        If OO_00oOO.DataTables(tableName).LoadFilter > "" Then
            OO_00oOO.DataTables(tableName).LoadFilter = ""
            OO_00oOO.DataTables(tableName).Load(True)
        End If

        ' Each tab page's text serves as both the name of the table control on the form and the
        ' suffix of the table name. For example, a page titled 基本账户 gives control "基本账户" and table
        ' "系统词典_基本账户". A page whose text names no control makes the lookup fail.
        For i As Integer = 0 To tab.TabPages.Count - 1
            Dim name As String = CType(tab.TabPages(i), C1.Win.C1Command.C1DockingTabPage).Text
            Dim tableName_Form As String = "系统词典_" & name
            Dim tbl As Foxtable.Table = CType(e.Form.Controls(name).Table, Foxtable.Table)
            Dim grid As C1FlexGrid = tbl.Grid

            grid.BackColor = Color.Transparent
            grid.Styles.EmptyArea.BackColor = Color.Transparent
            OO_00oOO.Tables(tableName_Form).ExtendLastCol = True
        Next

        ' Only this tab's table gets a category filter here; the other tab tables keep whatever
        ' filter they already have.
        OO_00oOO.Tables("系统词典_基本账户").Filter = "类别 = '基本账户'"

    End Sub


    Public Sub AoddPm8nwtrNLWT9v(ByVal e As Foxtable.FormEventArgs)
        '系统词典窗体关闭
        If OO_00oOO.DataTables("词典").HasChanges Then
            OO_00oOO.DataTables("词典").Save()
        End If
    End Sub

    Public Sub AMNCCRlHjSQ3Ft8Yb(ByVal e As Foxtable.ControlEventArgs)
        '系统开发工作台
        Dim fm As Foxtable.WinForm.Form = OO_00oOO.Forms("系统开发工作台")
        fm.Show(Int32.MaxValue, Int32.MaxValue)
        ' The main table is switched only after the form has been shown.
        OO_00oOO.MainTable = OO_00oOO.Tables("通讯录")

    End Sub

    Public Sub AjgJ79cdN4zGLDF0v(ByVal e As Foxtable.ControlEventArgs)
        '企业性质下拉列表()、
        e.Sender.ComboList = OO_00oOO.DataTables("词典").SQLGetComboListString("名称", "[类别]='基本账户'", "_SortKey")


    End Sub


    Public Sub AWU35ci7SMAl4mOsX(ByVal e As Foxtable.ControlEventArgs)
        'US_收支统计分析_按钮_基本账户打印
        Dim chart As Foxtable.WinForm.Chart = CType(e.Form.Controls("ChartBaseCount"), Foxtable.WinForm.Chart)
        chart.Print(True, True)

    End Sub

    Public Sub ATRgKmj0KqGn9rfmS(ByVal e As Foxtable.FormEventArgs)
        '收支统计分析初始化
        e.Form.Controls("SplitWin1").SplitterDistance = 60
        e.Form.Controls("SplitWin3").SplitterDistance = 342
        e.Form.Controls("SplitWin4").SplitterDistance = 342
        e.Form.Controls("SplitWin5").SplitterDistance = 342

        Dim dte_开始 As Foxtable.WinForm.DateTimePicker = CType(e.Form.Controls("DatePk_开始日期"), Foxtable.WinForm.DateTimePicker)
        Dim dte_结束 As Foxtable.WinForm.DateTimePicker = CType(e.Form.Controls("DatePk_结束日期"), Foxtable.WinForm.DateTimePicker)
        Dim dat As Date = Date.Today
        ' The range covers the whole current month. Date.DaysInMonth gives the last day, for
        ' example 29 for February in a leap year and 28 otherwise.
        dte_开始.Value = New Date(dat.Year, dat.Month, 1)
        dte_结束.Value = New Date(dat.Year, dat.Month, Date.DaysInMonth(dat.Year, dat.Month))


        ' The formats, list mode and style below apply to this named table, not to the two grids
        ' whose colors are set just after.
        Dim tableName_Form As String = "收支统计分析_Tbl_收入支出"
        Dim tbl As Foxtable.Table = CType(e.Form.Controls("Tbl_BaseCount").Table, Foxtable.Table)
        Dim grid As C1FlexGrid = tbl.Grid

        grid.BackColor = Color.White
        grid.Styles.EmptyArea.BackColor = Color.White

        tbl = CType(e.Form.Controls("Tbl_Count").Table, Foxtable.Table)
        grid = tbl.Grid

        grid.BackColor = Color.White
        grid.Styles.EmptyArea.BackColor = Color.White

        OO_00oOO.Tables(tableName_Form).AllowEdit = False
        ' Redraw stays stopped while the formats, list mode and shared style are applied, so the
        ' grid repaints only once, at ResumeRedraw.
        OO_00oOO.Tables(tableName_Form).StopRedraw()

        ' The date formats use the 年/月/日 markers; "C" on the amount columns is the standard .NET
        ' currency format for the current culture.
        OO_00oOO.Tables(tableName_Form).DataTable.DataCols("发生日期").SetFormat("yyyy年MM月dd日")
        OO_00oOO.Tables(tableName_Form).DataTable.DataCols("记账时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        OO_00oOO.Tables(tableName_Form).DataTable.DataCols("更新时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        OO_00oOO.Tables(tableName_Form).DataTable.DataCols("收入").SetFormat("C")
        OO_00oOO.Tables(tableName_Form).DataTable.DataCols("支出").SetFormat("C")


        OO_00oOO.Tables(tableName_Form).ListMode = True

        OO_00oOO.Functions.Execute("设置表格样式", tableName_Form)


        OO_00oOO.Tables(tableName_Form).ResumeRedraw()


    End Sub

    Public Sub AuInwLU9Z3EMmZwRB(ByVal e As Foxtable.ControlEventArgs)
        '历史收支统计分析
        '添加分组 
        Dim tableName As String = "历史收支统计分析_Tbl_BaseCount"
        ' Existing groups are cleared first so repeated runs don't stack totals. GroupOn "*" puts
        ' every row in one group, so the result is a single row captioned 总计 that sums 金额.
        ' GroupAboveData = False places that row below the data.
        With OO_00oOO.Tables(tableName)
            .SubtotalGroups.Clear()
            .GroupAboveData = False
            .TreeVisible = False
            .SpillNode = True


            Dim group As New Foxtable.SubtotalGroup()
            group.Aggregate = Foxtable.AggregateEnum.Sum
            group.GroupOn = "*"
            group.TotalOn = "金额"
            group.Caption = "总计"
            .SubtotalGroups.Add(group)
            .Subtotal(False)
        End With

        '添加分组 
        tableName = "历史收支统计分析_Tbl_Count"
        ' Same single grand-total setup as above, applied to the second grid's table.
        With OO_00oOO.Tables(tableName)
            .SubtotalGroups.Clear()
            .GroupAboveData = False
            .TreeVisible = False
            .SpillNode = True

            Dim group As New Foxtable.SubtotalGroup()
            group.Aggregate = Foxtable.AggregateEnum.Sum
            group.GroupOn = "*"
            group.TotalOn = "金额"
            group.Caption = "总计"
            .SubtotalGroups.Add(group)
            .Subtotal(False)
        End With

    End Sub

    Public Sub ArgrSA2LcMvlIlgA7(ByVal e As Foxtable.ControlEventArgs)
        '生成统计月表按钮
        Dim cmb_年 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_年"), Foxtable.WinForm.ComboBox)
        Dim cmb_月 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_月"), Foxtable.WinForm.ComboBox)
        ' Both a year and a month must be selected; if either is missing, none of the steps below
        ' run.
        If cmb_年.Value Is Nothing Then
            Exit Sub
        End If
        If cmb_月.Value Is Nothing Then
            Exit Sub
        End If

        Dim btn_数据设置 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_数据设置"), Foxtable.WinForm.Button)
        Dim btn_数据筛选 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_数据筛选"), Foxtable.WinForm.Button)
        Dim btn_数据统计 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_数据统计"), Foxtable.WinForm.Button)

        Dim btn_生成统计表 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_生成统计表"), Foxtable.WinForm.Button)
        Dim btn_生成饼图 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_生成饼图"), Foxtable.WinForm.Button)
        Dim btn_生成饼图1 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_生成饼图1"), Foxtable.WinForm.Button)

        ' Form redraw is stopped while six button handlers run in the order clicked: data setup,
        ' filter, table generation, statistics, then the two pie charts. The statistics click
        ' comes after the table-generation click.
        e.Form.StopRedraw()

        btn_数据设置.PerformClick()
        btn_数据筛选.PerformClick()
        btn_生成统计表.PerformClick()
        btn_数据统计.PerformClick()
        btn_生成饼图.PerformClick()
        btn_生成饼图1.PerformClick()

        e.Form.ResumeRedraw()

    End Sub

    Public Sub A6AZ1nAkkw1Ynywzy(ByVal e As Foxtable.ControlEventArgs)
        '重新加载所有表
        For Each tbl As Foxtable.Table In OO_00oOO.Tables
            OO_00oOO.DataTables(tbl.Name).LoadFilter = "[_Identify] Is Null"
            OO_00oOO.DataTables(tbl.Name).Load(True)
        Next
    End Sub

    Public Sub A60192QAvAji4JwP9(ByVal e As Foxtable.ControlEventArgs)
        '通讯录使用说明：帮助
        OO_00oOO.ShowHelpWindow("通讯录使用说明\通讯录导入.htm")
    End Sub

    Public Sub Ap9tlWKJVK1ASXTLM(ByVal e As Foxtable.ControlEventArgs)
        '公司地址的省份联动
        Dim tableName As String = "行政区域"
        Dim fm As Foxtable.WinForm.Form = e.Form
        Dim str As String
        Dim Cmb_省 As Foxtable.WinForm.ComboBox = CType(fm.Controls("Comb_公司地址省"), Foxtable.WinForm.ComboBox)

        ' The region table is loaded on first use, with its load filter cleared, so the lookups
        ' below see every row.
        If Not OO_00oOO.DataTables.Contains(tableName) Then
            OO_00oOO.DataTables.Load(tableName)
            OO_00oOO.DataTables(tableName).LoadFilter = ""
            OO_00oOO.DataTables(tableName).Load(True)
        End If
        ' Empty text restores the full province list, ordered by _Identify.
        If e.Sender.Text = "" Then
            Cmb_省.Items.Clear()
            Cmb_省.ComboList = OO_00oOO.DataTables("行政区域").GetComboListString("省", "", "_Identify")
        Else
            ' The function "中文字母判断" picks the match mode. When it returns True, the typed text is
            ' matched against 省. Otherwise the text is turned into pinyin initials and matched
            ' against 省拼音首字母. In both cases single quotes are doubled, so input a'b becomes
            ' '%a''b%' inside the Like pattern.
            If OO_00oOO.Functions.Execute("中文字母判断", e.Sender.Text) = True Then
                '中文查询
                str = "[省]  Like  '%" & CStr(e.Sender.Text).Replace("'", "''") & "%'"
            Else
                str = "[省拼音首字母]  Like  '%" + ChinesFunctions.GetPY(CStr(e.Sender.Text), True).Replace("'", "''") + "%'"
            End If
            Cmb_省.Items.Clear()
            Cmb_省.ComboList = OO_00oOO.DataTables("行政区域").GetComboListString("省", str, "_Identify")
        End If
    End Sub

    Public Sub An6AZ8D1UCWj7OSkA(ByVal e As Foxtable.ControlEventArgs)
        '窗口载入时候，省份下拉菜单

        Dim tableName As String = "行政区域"

        Dim Cmb_公司地址省 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_公司地址省"), Foxtable.WinForm.ComboBox)
        Dim Cmb_家庭地址省 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_家庭地址省"), Foxtable.WinForm.ComboBox)

        ' On first load the region table is loaded and both province combos are filled.
        If Not OO_00oOO.DataTables.Contains(tableName) Then
            OO_00oOO.DataTables.Load(tableName)
            OO_00oOO.DataTables(tableName).LoadFilter = ""
            OO_00oOO.DataTables(tableName).Load(True)

            Cmb_公司地址省.ComboList = OO_00oOO.DataTables("行政区域").GetComboListString("省", "", "_Identify")
            Cmb_家庭地址省.ComboList = OO_00oOO.DataTables("行政区域").GetComboListString("省", "", "_Identify")
        Else
            ' When the table is already loaded, only the company-address combo is refilled, and
            ' only if it has no value; the home-address combo is left as it is.
            If Cmb_公司地址省.Value Is Nothing Then
                Cmb_公司地址省.Items.Clear()
                Cmb_公司地址省.ComboList = OO_00oOO.DataTables("行政区域").GetComboListString("省", "", "_Identify")
            End If
        End If

    End Sub

    Public Sub A1xQ0buHFvS49burb(ByVal e As Foxtable.ControlKeyEventArgs)
        ' The Down arrow opens the drop-down and selects the first item when the list is not
        ' empty; other keys do nothing.
        If e.KeyCode = Keys.Down Then
            e.Sender.OpenDropDown()
            If e.Sender.Items.Count > 0 Then
                e.Sender.SelectedIndex = 0
            End If
        End If

    End Sub

    Public Sub AlHebhQS0dwcu0K0I(ByVal e As Foxtable.ControlEventArgs)
        '系统导航：关于我们
        OO_00oOO.Forms("关于我们窗口").Open(Int32.MaxValue, Int32.MaxValue)

    End Sub

    Public Sub AEbwYgkMzigmLfpcV(ByVal e As Foxtable.ControlEventArgs)


    End Sub

    Public Sub AZlIy515EFPf1b00p(ByVal e As Foxtable.ListViewRowEventArgs)

        Dim LstViewAccount As Foxtable.WinForm.ListView = CType(e.Form.Controls("LstViewAccount"), Foxtable.WinForm.ListView)

        ' The row comes from the list view's Current, not from the event argument, and its Tag is
        ' cast to a DataRow.
        Dim lstViewrow As Foxtable.WinForm.ListViewRow = LstViewAccount.Current
        If lstViewrow Is Nothing Then
            Exit Sub
        End If

        Dim dtrow As Foxtable.DataRow = CType(lstViewrow.Tag, Foxtable.DataRow)
        Dim pos As Integer = OO_00oOO.Tables("账户名称").FindRow(dtrow)
        ' FindRow gives a negative result when the row is not in the 账户名称 table, and then the
        ' position is left unchanged.
        If pos >= 0 Then
            OO_00oOO.Tables("账户名称").Position = pos
        End If
    End Sub

    Public Sub A4PezGPXn3nDl4LU3(ByVal e As Foxtable.ControlEventArgs)
        'ED_窗口载入_系统配置_子窗口
        Dim btn_修改 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_修改"), Foxtable.WinForm.Button)
        ' Clicking the edit button runs that button's handler as part of loading.
        btn_修改.PerformClick()

    End Sub

    Public Sub AjvoUvSuAHTJsmPCS(ByVal e As Foxtable.ControlEventArgs)
        '更新往来关系表的列宽设置

        Dim tableName_Form As String = "往来关系"

        ' Existing settings for this table are deleted first, so running again replaces the rows
        ' rather than duplicating them.
        OO_00oOO.DataTables("表列宽设置").DeleteFor("[表名称]='" & tableName_Form & "'")

        Dim tableName As String = "往来关系"

        ' Each column of 往来关系 gets one settings row, marked visible with width 100, and all rows
        ' are saved together at the end.
        For Each col As Foxtable.Col In OO_00oOO.Tables(tableName).Cols
            Dim row As Foxtable.Row = OO_00oOO.Tables("表列宽设置").AddNew()
            row.Item("表名称") = tableName_Form
            row.Item("列名") = col.Name
            row.Item("列标题") = col.Caption
            row.Item("显隐") = True
            row.Item("宽度") = 100
        Next

        OO_00oOO.DataTables("表列宽设置").Save()
    End Sub

    Public Sub A518yWtOyjVlmLpAv(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitWin1").SplitterDistance = 60

        e.Form.Controls("SplitWin4").SplitterDistance = 342
        e.Form.Controls("SplitWin5").SplitterDistance = 342


        Dim cmb_年 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_年"), Foxtable.WinForm.ComboBox)
        Dim cmb_月 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_月"), Foxtable.WinForm.ComboBox)

        cmb_年.Items.Clear()
        cmb_月.Items.Clear()

        Dim dat As Date = Date.Today
        Dim year As Integer = dat.Year
        ' The year list covers five years back to three ahead, nine entries in all. For a current
        ' year Y it runs Y-5 to Y+3, and defaults to Y and the current month.
        For i As Integer = year - 5 To year + 3
            cmb_年.Items.Add(i)
        Next
        cmb_年.Value = year

        For i As Integer = 1 To 12
            cmb_月.Items.Add(i)
        Next
        cmb_月.Value = dat.Month


        Dim dte_开始 As Foxtable.WinForm.DateTimePicker = CType(e.Form.Controls("DatePk_开始日期"), Foxtable.WinForm.DateTimePicker)
        Dim dte_结束 As Foxtable.WinForm.DateTimePicker = CType(e.Form.Controls("DatePk_结束日期"), Foxtable.WinForm.DateTimePicker)
        ' Only the start date is set here; the end-date picker keeps its value.
        dte_开始.Value = New Date(dat.Year, dat.Month, 1)


        Dim tableName As String = "收支汇总表"

        OO_00oOO.Tables(tableName).AllowEdit = False

        OO_00oOO.Tables(tableName).StopRedraw()
        ' The empty area is transparent while the shared style runs and is set to white afterward,
        ' so white is the final color.
        OO_00oOO.Tables(tableName).DataTable.SysStyles("EmptyArea").BackColor = Color.Transparent

        OO_00oOO.Tables(tableName).DataTable.DataCols("发生日期").SetFormat("yyyy年MM月dd日")
        OO_00oOO.Tables(tableName).DataTable.DataCols("生成时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        OO_00oOO.Tables(tableName).DataTable.DataCols("金额").SetFormat("C")

        OO_00oOO.Tables(tableName).ListMode = True


        OO_00oOO.Functions.Execute("设置表格样式", tableName)

        OO_00oOO.Tables(tableName).DataTable.SysStyles("EmptyArea").BackColor = Color.White

        OO_00oOO.Tables(tableName).ResumeRedraw()


        Dim tbl As Foxtable.Table = CType(e.Form.Controls("Tbl_BaseCount").Table, Foxtable.Table)
        Dim grid As C1FlexGrid = tbl.Grid

        grid.BackColor = Color.White
        grid.Styles.EmptyArea.BackColor = Color.White

        tbl = CType(e.Form.Controls("Tbl_Count").Table, Foxtable.Table)
        grid = tbl.Grid

        grid.BackColor = Color.White
        grid.Styles.EmptyArea.BackColor = Color.White
    End Sub

    Public Sub AFBfXfvyFaQJ6pHgA(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()
    End Sub

    Public Sub AoRgL9WTPItsUtYpA(ByVal e As Foxtable.ControlEventArgs)

        Dim ChartBaseType As Foxtable.WinForm.Chart = CType(e.Form.Controls("ChartBaseType"), Foxtable.WinForm.Chart)

        ChartBaseType.Print(True, True)
    End Sub

    ''' <summary>
    ''' Every save and cancel button is disabled, so editing stays off until another handler enables
    ''' them.
    ''' </summary>
    Public Sub AlH2X57qUZdE4QlFK(ByVal e As Foxtable.ControlEventArgs)
        '默认非编辑菜单下

        Dim btn_保存 As Foxtable.WinForm.Button = CType(e.Form.Controls("保存"), Foxtable.WinForm.Button)
        Dim btn_取消 As Foxtable.WinForm.Button = CType(e.Form.Controls("取消"), Foxtable.WinForm.Button)

        Dim btn_备忘录保存 As Foxtable.WinForm.Button = CType(e.Form.Controls("备忘录保存"), Foxtable.WinForm.Button)
        Dim btn_备忘录取消 As Foxtable.WinForm.Button = CType(e.Form.Controls("备忘录取消"), Foxtable.WinForm.Button)

        Dim btn_附加信息保存 As Foxtable.WinForm.Button = CType(e.Form.Controls("附加信息保存"), Foxtable.WinForm.Button)
        Dim btn_附件信息取消 As Foxtable.WinForm.Button = CType(e.Form.Controls("附件信息取消"), Foxtable.WinForm.Button)


        btn_保存.Enabled = False
        btn_取消.Enabled = False
        btn_备忘录保存.Enabled = False
        btn_备忘录取消.Enabled = False
        btn_附加信息保存.Enabled = False
        btn_附件信息取消.Enabled = False

    End Sub

    Public Sub A1zAEbC6vL7xwjYs1(ByVal e As Foxtable.ControlEventArgs)
        'ED_窗口载入_系统配置

        Dim btn_取消 As Foxtable.WinForm.Button = CType(e.Form.Controls("Btn_取消"), Foxtable.WinForm.Button)
        ' Clicking the cancel button on load puts the form in the state that button's handler
        ' leaves.
        btn_取消.PerformClick()
    End Sub

    Public Sub Ap7360cyb03RkSnrB(ByVal e As Foxtable.ControlEventArgs)
        'ED_系统配置_编辑
        OO_00oOO.TableCaptionVisible = True

    End Sub

    Public Sub ATLOp4LP3fuOXU8pH(ByVal e As Foxtable.ControlEventArgs)

        ' The current row of the current table is deleted only after a Yes answer and only when
        ' such a row exists; no save is done here.
        If Windows.Forms.MessageBox.Show("是否删除?", "请确认", Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            If OO_00oOO.CurrentTable.Current IsNot Nothing Then OO_00oOO.CurrentTable.Current.Delete()
        End If

    End Sub

    Public Sub AGWjPdBVmOFEQQItZ(ByVal e As Foxtable.ControlEventArgs)
        '往来关系
        Dim fm As Foxtable.WinForm.Form = OO_00oOO.Forms("往来关系管理")
        ' The form is opened before the list mode, theme and table style are applied, then shown,
        ' and the main table is switched last. The theme name comes from Vars("AppVisualStyle")
        ' through CStr.
        fm.Open(Int32.MaxValue, Int32.MaxValue)
        OO_00oOO.Tables("往来关系").ListMode = True
        fm.SetTheme(CStr(OO_00oOO.Vars("AppVisualStyle")))
        OO_00oOO.Functions.Execute("设置表格样式", "往来关系")
        fm.Show(Int32.MaxValue, Int32.MaxValue)


        OO_00oOO.MainTable = OO_00oOO.Tables("往来关系")
    End Sub

    Public Sub AGG2FXMX4J4VbG16u(ByVal e As Foxtable.ControlEventArgs)
        ' The control's current value is committed through WriteValue when this event fires.
        e.Sender.WriteValue()

    End Sub
End Module
