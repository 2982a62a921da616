' Event handlers for a Foxtable bookkeeping application's forms and buttons. Form-load handlers
' clear table filters, apply column widths stored in the 表列宽设置 table, make detail boxes read-only
' and set date formats. Button handlers open other forms, click other buttons, delete accounts
' with their 流水账 rows, move column-setting rows up, cancel edits and print a chart.
' Vars("AppDBConnectName") names the connection for direct SQL, and Vars("g_EditFlag") is set here
' before an edit form opens and reset on cancel. Option Compare Text makes the string comparisons
' below, such as LoadFilter > "", case-insensitive.
Option Compare Text
Imports Foxtable
Imports System.Drawing
Imports Foxtable.WinForm

Partial Public Module UserCode
    ''' <summary>
    ''' Load handler for the 货币类型 window: shows every row, applies saved column widths and makes the
    ''' detail boxes read-only.
    ''' </summary>
    Sub APTIUIc9S2Bpjtv5W(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitWin1").SplitterDistance = 60

        '货币类型
        Tables("货币类型").DataTable.SysStyles("EmptyArea").BackColor = Color.Transparent
        ' Any load filter left from an earlier view is cleared, and the table reloaded, so the
        ' grid holds the whole table.
        If DataTables("货币类型").LoadFilter > "" Then
            DataTables("货币类型").LoadFilter = ""
            DataTables("货币类型").Load(True)
        End If

        Dim cmd As New SQLCommand
        cmd.ConnectionName = Vars("AppDBConnectName")
        ' Ordering by _SortKey makes the width string list columns in the same order as the
        ' settings table.
        cmd.CommandText = "Select * from {表列宽设置} Where [表名称]='货币类型' Order By [_SortKey]"
        Dim Table_ColWidth As DataTable = cmd.ExecuteReader
        Dim ColWidth As String = ""
        For Each Row As DataRow In Table_ColWidth.DataRows
            ' Rows marked hidden are skipped, so they never reach the string passed to
            ' SetColVisibleWidth.
            If Row("显隐") = True Then
                ' Builds alternating name and width pairs; two shown rows (货币名称, 120) and (汇率, 80)
                ' give "货币名称|120|汇率|80|".
                ColWidth = ColWidth & Row("列名") & "|" & Row("宽度") & "|"
            End If
        Next
        ' Removes the trailing separator left by the loop; if no row is shown the string stays
        ' empty.
        ColWidth = ColWidth.Trim("|")
        Tables("货币类型").SetColVisibleWidth(ColWidth)
        Tables("货币类型").ExtendLastCol = True
        e.Form.Controls("Tbl_货币类型").Select()
        '禁用一些控件
        e.Form.Controls("Txt_货币名称").Enabled = False
        e.Form.Controls("Txt_货币代码").Enabled = False
        e.Form.Controls("Txt_汇率").Enabled = False
        e.Form.Controls("Txt_创建时间").Enabled = False
        e.Form.Controls("Txt_更新时间").Enabled = False
        '设置日期格式
        Dim txt_创建时间 As TextBox = e.Form.Controls("Txt_创建时间")
        Dim txt_更新时间 As TextBox = e.Form.Controls("Txt_更新时间")
        ' Year, month and day markers with 24-hour time; the grid columns below get the same
        ' format so box and grid read alike.
        txt_创建时间.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        txt_更新时间.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        '设置表格列格式
        Tables("货币类型").DataTable.DataCols("创建时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        Tables("货币类型").DataTable.DataCols("更新时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
    End Sub
    Sub AWOhisutDPO591e4P(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "系统词典"
        Forms(TableName).Show()
    End Sub

    Sub AyHeJTD5Luiha5Tpe(ByVal e As Foxtable.ControlEventArgs)
        ' Clicks the form's save button so this handler runs exactly the same save logic.
        Dim btn As Button = e.Form.Controls("Btn_保存")
        btn.PerformClick()
    End Sub

    Sub AcZf7WDfw1LM6BWyG(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "数据库信息表"
        ' Does nothing without a selected row. g_EditFlag is set before Open so the edit window
        ' can read it while it loads.
        If Tables(TableName).Current IsNot Nothing Then
            Vars("g_EditFlag") = 2
            Forms("数据源编辑窗口").Open()
        End If
    End Sub

    Sub AE97Le7Rf4OwEmQ4p(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "表列宽设置"
        Forms(TableName).Show()
    End Sub

    Sub AC8Pk6ZpaQtChBxbg(ByVal e As Foxtable.ControlEventArgs)
        ' Clicks five buttons in a fixed order, filter and statistics before the charts; redraw is
        ' paused so the form repaints once at the end.
        If e.Sender.Value IsNot Nothing Then
            Dim btn_数据筛选 As Button = e.Form.Controls("Btn_数据筛选")
            Dim btn_数据统计 As Button = e.Form.Controls("Btn_数据统计")
            Dim btn_BtnChartLine As Button = e.Form.Controls("Btn_生成统计表")
            Dim btn_BtnChartPie As Button = e.Form.Controls("Btn_生成饼图")
            Dim btn_BtnChartPie1 As Button = e.Form.Controls("Btn_生成饼图1")
            e.Form.StopRedraw()
            btn_数据筛选.PerformClick()
            btn_数据统计.PerformClick()
            btn_BtnChartLine.PerformClick()
            btn_BtnChartPie.PerformClick()
            btn_BtnChartPie1.PerformClick()
            e.Form.ResumeRedraw()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected account from the list view after confirmation, optionally with its 流水账
    ''' rows, then saves.
    ''' </summary>
    Sub AGG3UVAGu3njq3lTd(ByVal e As Foxtable.ControlEventArgs)
        Dim Ls_赋值 As WinForm.ListView '账户名称
        Dim Ls_当前数据行 As WinForm.ListViewRow
        Dim Row_删除 As DataRow
        Dim cmd As New SQLCommand

        Ls_赋值 = e.Form.Controls("LstViewAccount")
        Ls_当前数据行 = Ls_赋值.Current
        If Ls_当前数据行 Is Nothing Then Exit Sub

        ' Each list item's Tag holds the DataRow it shows, so deleting through it removes the
        ' table row too.
        Row_删除 = Ls_当前数据行.Tag

        Dim result As DialogResult = MessageBox.Show("确定要删除账户[" & Row_删除("账户名称") & "]的信息?", "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            cmd.ConnectionName = Vars("AppDBConnectName")
            ' Appending "" turns a null name into an empty string; doubling quotes keeps a name
            ' like A'B valid inside the SQL literal as A''B.
            Dim Str_账户名称 As String = Row_删除("账户名称") & ""
            Str_账户名称 = Str_账户名称.Replace("'", "''")
            '检测该账户名称下是否有关联的流水账记录
            Dim Str_SQL As String = "Select Count(*) From {流水账} Where [账户名称] = '" & Str_账户名称 & "'"
            cmd.CommandText = Str_SQL
            ' The count comes back as an Object and is compared late-bound, so any positive count
            ' triggers the second question.
            Dim Int_Result As Object = cmd.ExecuteScalar()
            If Int_Result > 0 Then
                Dim Res As DialogResult = MessageBox.Show("是否要删除该账户对应的流水账记录?", "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If Res = DialogResult.Yes Then
                    '直接删除账户对应的流水账信息
                    DataTables("流水账").SQLDeleteFor("[账户名称] = '" & Str_账户名称 & "'")
                    DataTables("流水账").SQLDeleteFor("[收支基本类型] = '" & Str_账户名称 & "'" & "And [流水账类型] =4 ")
                End If
            End If
            ' The account row is deleted even when the user declines to remove its ledger rows.
            Row_删除.Delete()
            Ls_当前数据行.Delete()
        Else
            Exit Sub
        End If

        ' Commits the account deletion; the SQLDeleteFor calls above need no save.
        DataTables("账户名称").Save()
        e.Form.Controls("LstViewAccount").Select()

        ' Reselects the list item whose key matches the table's new current row, so the selection
        ' stays in step after the deletion.
        If Tables("账户名称").Current IsNot Nothing Then
            选中列表数据行(Ls_赋值, Tables("账户名称").Current("_Identify"))
        End If
    End Sub

    ''' <summary>
    ''' Moves the current column-setting row up by swapping its four values with the row above
    ''' rather than moving the row. At position 0 there is nothing above, so it exits.
    ''' </summary>
    Sub AImmr3UAN19MR47iS(ByVal e As Foxtable.ControlEventArgs)
        If CurrentTable.Position = 0 Then Exit Sub
        Dim CurrentRow As Row, ReferRow As Row, t As String, t1 As String, w As Integer, b As Boolean
        CurrentRow = CurrentTable.Current
        ReferRow = CurrentTable.Rows(CurrentTable.Current.Index - 1)
        t = ReferRow.Item("列名")
        t1 = ReferRow.Item("列标题")
        b = ReferRow.Item("显隐")
        w = ReferRow.Item("宽度")
        ReferRow.Item("列名") = CurrentRow.Item("列名")
        ReferRow.Item("列标题") = CurrentRow.Item("列标题")
        ReferRow.Item("显隐") = CurrentRow.Item("显隐")
        ReferRow.Item("宽度") = CurrentRow.Item("宽度")
        CurrentRow.Item("列名") = t
        CurrentRow.Item("列标题") = t1
        CurrentRow.Item("显隐") = b
        CurrentRow.Item("宽度") = w
        ' Moving the position with the swapped values keeps the selection on the moved entry: at
        ' position 3 the values of rows 2 and 3 swap and position becomes 2.
        CurrentTable.Position = CurrentTable.Position - 1
        ' Saves at once, so the new order is stored without a separate save.
        CurrentTable.DataTable.Save()
    End Sub

    Sub AakEsxfsLSSwl21Ve(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "流水账"
        ' Discards every unsaved 流水账 edit, locks the grid and resets g_EditFlag to 0 before
        ' closing.
        DataTables(TableName).RejectChanges()
        Tables(TableName).AllowEdit = False
        Vars("g_EditFlag") = 0
        e.Form.Close()
    End Sub

    Sub AASNtB8om07v6RKGa(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "公司信息"
        ' Deletes the current 公司信息 row only after the user confirms; it is not saved here.
        If Tables(TableName).Current Is Nothing Then Exit Sub
        Dim Var_表头编码 As String
        Var_表头编码 = Tables(TableName).Current.DataRow("单位名")
        Dim result As DialogResult = MessageBox.Show("确定要删除单位为[" & Var_表头编码 & "]的信息?", "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then

            Tables(TableName).Current.Delete()

        Else
            Exit Sub
        End If
    End Sub

    Sub AVFR5Y2bTQETEj7ir(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "民族表"
        ' Loads 民族表 only the first time it is needed, then fills it with every row.
        If Not DataTables.Contains(TableName) Then
            DataTables.Load(TableName)
            DataTables(TableName).LoadFilter = ""
            DataTables(TableName).Load(True)
        End If
        ' Lists the 民族名称 values ordered by 序号, with an empty filter so no row is left out.
        e.Sender.ComboList = DataTables(TableName).GetComboListString("民族名称", "", "序号")
    End Sub

    Sub AJnEfTLmaVOTHQIO8(ByVal e As Foxtable.ControlEventArgs)
        Dim com As WinForm.ComboBox = e.Form.Controls("Comb_收入支出类型")
        com.Value = ""
    End Sub

    Sub Apv3Fwiv6zKRc8v2a(ByVal e As Foxtable.ControlEventArgs)
        ' Text that is not a date leaves the lunar picker unchanged.
        If e.Sender.Value Is Nothing Then Exit Sub
        Dim dtp As WinForm.DateTimePicker '农历生日日期控件
        dtp = e.Form.Controls("农历生日日期控件")
        Dim l_write As System.DateTime
        If System.DateTime.TryParse(e.Sender.Value, l_write) Then
            Dim l As New Lunar(l_write)
            ' The lunar year, month and day are put into a DateTime only so the picker can show
            ' them. The value is not a calendar date; a lunar day past the end of that calendar
            ' month (the 30th of the second month) can't be shown, and the picker is cleared.
            If l.Day > DateTime.DaysInMonth(l.Year, l.Month) Then
                dtp.Value = Nothing
            Else
                dtp.Value = New DateTime(l.Year, l.Month, l.Day)
            End If
            ' Writes the picker's value, even when cleared, back to the field it is bound to.
            dtp.WriteValue()
        End If
    End Sub

    ''' <summary>
    ''' Load handler for the income and expense summary window: sets the date range to the current
    ''' month and formats the grid.
    ''' </summary>
    Sub AZPN5trNxEPhgmwp1(ByVal e As Foxtable.FormEventArgs)

        e.Form.Controls("SplitWin1").SplitterDistance = 60
        e.Form.Controls("SplitWin3").SplitterDistance = 363
        Dim DatePk_开始日期 As WinForm.DateTimePicker = e.Form.Controls("DatePk_开始日期")
        Dim DatePk_结束日期 As WinForm.DateTimePicker = e.Form.Controls("DatePk_结束日期")
        Dim Date_CurrMonth As DateTime = Date.Today

        DatePk_开始日期.Value = New DateTime(Date_CurrMonth.Year, Date_CurrMonth.Month, 1)
        ' The end date uses the month's own length, so a 30-day month gives day 1 to day 30 and
        ' February's leap day is included.
        DatePk_结束日期.Value = New DateTime(Date_CurrMonth.Year, Date_CurrMonth.Month, System.DateTime.DaysInMonth(Date_CurrMonth.Year, Date_CurrMonth.Month))

        Dim TblRiZhangCount As String = "收支汇总明细_Tbl_收入支出"
        Tables(TblRiZhangCount).AllowEdit = False '禁止表格编辑
        ' Redraw is paused until every format is set, so the grid repaints once.
        Tables(TblRiZhangCount).StopRedraw()
        '设置日期格式
        Tables(TblRiZhangCount).DataTable.DataCols("发生日期").SetFormat("yyyy年MM月dd日")
        Tables(TblRiZhangCount).DataTable.DataCols("记账时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        Tables(TblRiZhangCount).DataTable.DataCols("更新时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        '设置货币符号
        Tables(TblRiZhangCount).DataTable.DataCols("收入").SetFormat("C")
        Tables(TblRiZhangCount).DataTable.DataCols("支出").SetFormat("C")
        Tables(TblRiZhangCount).ListMode = True
        ' Runs the shared user function 设置表格样式 with this table's name.
        Functions.Execute("设置表格样式", TblRiZhangCount)
        Tables(TblRiZhangCount).ResumeRedraw()
    End Sub
    Sub A9nRk7iQvDbo6CMkY(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String = "公司信息"
        ' Discards unsaved 公司信息 edits before closing the form.
        DataTables(TableName).RejectChanges()
        e.Form.Close()
    End Sub
    Sub Agx0NWeIR7FondbdB(ByVal e As Foxtable.ControlEventArgs)
        ' Clears the filter of every open table and reloads it in full.
        For Each tbl As Foxtable.Table In Tables
            DataTables(tbl.Name).LoadFilter = ""
            DataTables(tbl.Name).Load(True)
        Next
    End Sub
    Sub AD18tUyD3S4xLlMXm(ByVal e As Foxtable.ControlEventArgs)
        Dim table_import As Table = e.Form.Controls("TblImport").Table
        Dim str_method_type As String = e.Form.Controls("Txt_导入文件").Value
        Dim str_form_name As String = e.Form.Controls("Comb_表单").Value
        ' Adds a mapping row only when both an import file and a target form are set; under VB
        ' string rules an unset value also counts as "".
        If str_method_type = "" OrElse str_form_name = "" Then
            Exit Sub
        End If
        table_import.AddNew()
    End Sub
    Rem 导入数据-表单管理-设置窗体显示样式-导入数据表窗口打开-导入数据表窗口载入完毕
    Sub AoViKmiIm9ps2z2Ji(ByVal e As Foxtable.FormEventArgs)
        ' Gives each control on the form a 9-point 微软雅黑 font.
        Dim control_item As WinForm.Control
        For Each control_item In e.Form.Controls
            control_item.Font = New Font("微软雅黑", 9)
        Next
        Rem 新建导入数据表
        Dim dtbl As New DataTableBuilder("导入数据表")
        ' Builds an in-memory table with two string columns of length 100, one for each side of
        ' the field mapping.
        dtbl.AddDef("来源字段", GetType(String), 100)
        dtbl.AddDef("接收字段", GetType(String), 100)
        Rem 设置表单样式
        Dim TableImport As Table = e.Form.Controls("TblImport").Table
        TableImport.ExtendLastCol = True
        With e.Form.Controls("TblImport").Table
            ' Binding the built data source replaces the grid's contents, so every load starts
            ' with an empty mapping.
            .DataSource = dtbl.BuildDataSource() '设置源数据
            .AllowEdit = True '允许编辑
            .AllowResizeRow = False '不能改变行高
            .DataTable.SysStyles("EmptyArea").BackColor = Color.Transparent
            .Cols(0).Width = 200 '列宽
            .ExtendLastCol = True '扩展最后一列
        End With
    End Sub

    ''' <summary>
    ''' Load handler for the 往来关系 window, following the same steps as the 货币类型 load: full reload,
    ''' saved widths, read-only boxes and date formats.
    ''' </summary>
    Sub AiAbJztNkPLU5SkA1(ByVal e As Foxtable.FormEventArgs)
        Dim TableName As String = "往来关系"
        '设置窗体显示样式
        '上面Splitter分隔条的位置
        e.Form.Controls("SplitWin1").SplitterDistance = 60

        '设置表格样式
        '表格颜色
        Tables(TableName).DataTable.SysStyles("EmptyArea").BackColor = Color.Transparent
        '设置列宽
        If DataTables(TableName).LoadFilter > "" Then
            DataTables(TableName).LoadFilter = ""
            DataTables(TableName).Load(True)
        End If
        Dim cmd As New SQLCommand
        cmd.ConnectionName = Vars("AppDBConnectName")
        cmd.CommandText = "Select * from {表列宽设置} Where [表名称]='往来关系' Order By [_SortKey]"
        Dim Table_ColWidth As DataTable = cmd.ExecuteReader
        Dim ColWidth As String = ""
        For Each Row As DataRow In Table_ColWidth.DataRows
            If Row("显隐") = True Then
                ColWidth = ColWidth & Row("列名") & "|" & Row("宽度") & "|"
            End If
        Next
        ColWidth = ColWidth.Trim("|")
        Tables(TableName).SetColVisibleWidth(ColWidth)
        Tables(TableName).ExtendLastCol = True
        '禁用一些控件
        e.Form.Controls("Txt_关系名").Enabled = False
        e.Form.Controls("Comb_关系").Enabled = False
        e.Form.Controls("Txt_手机").Enabled = False
        e.Form.Controls("Txt_电话").Enabled = False
        e.Form.Controls("Txt_传真").Enabled = False
        e.Form.Controls("Txt_邮件").Enabled = False
        e.Form.Controls("Txt_地址").Enabled = False
        e.Form.Controls("Txt_创建时间").Enabled = False
        e.Form.Controls("Txt_更新时间").Enabled = False
        '设置日期格式
        Dim txt_创建时间 As TextBox = e.Form.Controls("Txt_创建时间")
        Dim txt_更新时间 As TextBox = e.Form.Controls("Txt_更新时间")
        txt_创建时间.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        txt_更新时间.FormatString = "yyyy年MM月dd日 HH:mm:ss"
        '设置表格列格式
        Tables(TableName).DataTable.DataCols("创建时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        Tables(TableName).DataTable.DataCols("更新时间").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        ' The grid is enabled and focused last, after its columns and formats are set.
        e.Form.Controls("Tbl_往来关系").Enabled = True
        e.Form.Controls("Tbl_往来关系").Select()
    End Sub
    Sub A5uRvtEaIoQx4Grjq(ByVal e As Foxtable.ControlEventArgs)
        ' Prints the statistics chart on the form.
        Dim chart As WinForm.Chart = e.Form.Controls("ChartCount")
        chart.Print(True, True)
    End Sub

End Module
