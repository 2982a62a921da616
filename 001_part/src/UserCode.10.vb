' Event handlers for several maintenance windows share one edit cycle. A 修改 handler goes through
' 打开修改: it unlocks the table, disables the list, enables the inputs and swaps the 增加/删除/修改 buttons
' for 确定/取消. 确定 saves the table and then runs the routine that restores the idle layout, while 取消
' discards pending changes and restores that layout directly. Vars("g_EditFlag") records the mode
' these handlers set: 0 idle, 1 adding, 2 modifying. The income/expense type window rebuilds its
' ListView from the 表列宽设置 column settings, and its 确定 reloads that list and reselects the saved
' record by _Identify.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode
#Region "货币类型管理"
    '************货币类型修改******************
    ' 功能：同增加，但不新增行、不写创建时间，也不清空当前行
    '**************************
    Public Sub 货币类型修改(ByVal e As Foxtable.ControlEventArgs)
        ' With no current row there is nothing to modify, so the form stays locked.
        If Tables("货币类型").Current Is Nothing Then Exit Sub
        打开修改(e, "货币类型", "Tbl_货币类型", {"Txt_货币名称", "Txt_货币代码", "Txt_汇率"})
    End Sub

    '************修改：锁住列表，打开输入框，按钮换成确定和取消，选中第一个输入框******************
    Private Sub 打开修改(ByVal e As Foxtable.ControlEventArgs, ByVal tableName As String, ByVal listName As String, ByVal inputs As String())
        ' Table-level editing is switched on here and off again by the cancel path (as in 往来关系取消),
        ' so rows change only while the form is in edit mode.
        Tables(tableName).AllowEdit = True
        ' The list is disabled so the user cannot pick another row while the inputs are open.
        e.Form.Controls(listName).Enabled = False
        For Each name As String In inputs
            e.Form.Controls(name).Enabled = True
        Next
        e.Form.Controls("Btn_确定").Visible = True
        e.Form.Controls("Btn_取消").Visible = True
        e.Form.Controls("Btn_增加").Visible = False
        e.Form.Controls("Btn_删除").Visible = False
        e.Form.Controls("Btn_修改").Visible = False
        ' Mode 2 means modifying; 收入支出类型增加 calls this routine and then overwrites the flag with 1,
        ' so the order of those two steps matters.
        Vars("g_EditFlag") = 2
        ' inputs must hold at least one name, and the first one receives the focus.
        e.Form.Controls(inputs(0)).Select()
    End Sub

    '************货币类型确定：保存后按取消恢复按钮和输入框******************
    Public Sub 货币类型确定(ByVal e As Foxtable.ControlEventArgs)
        DataTables("货币类型").Save()
        Az3FCqXKzJa9m62Dm(e)
    End Sub
#End Region

#Region "账户名称管理"
    '************账户名称修改******************
    ' 功能：同增加，但不新增行、不写创建时间，也不清空当前行
    '**************************
    Public Sub 账户名称修改(ByVal e As Foxtable.ControlEventArgs)
        If Tables("账户名称").Current Is Nothing Then Exit Sub
        打开修改(e, "账户名称", "LstViewAccount", {"Txt_账户名称", "Txt_初始金额", "Txt_当前金额", "Comb_基本账户", "Comb_账户币种", "Txt_备注"})
    End Sub

    '************账户名称确定：保存、恢复按钮，并按载入事件重新填充列表******************
    Public Sub 账户名称确定(ByVal e As Foxtable.ControlEventArgs)
        Dim lv As WinForm.ListView = e.Form.Controls("LstViewAccount")
        DataTables("账户名称").Save()
        ' The id is read after Save and before the list is rebuilt, so the same record can be
        ' found again among the new list rows.
        Dim id As Object = Tables("账户名称").Current("_Identify")
        AVzv4aLuQ7le00bZX(e)
        '载入事件会再添加一遍列
        lv.Columns.Clear()
        ' The window's load handler is called directly, with a FormEventArgs built from this form,
        ' to refill the list as it does when the window opens.
        A8HR4TewG2b6wsTzr(New Foxtable.FormEventArgs(e.Form))
        选中列表数据行(lv, id)
    End Sub

    '************选中列表中编号为id的数据行******************
    Private Sub 选中列表数据行(ByVal lv As WinForm.ListView, ByVal id As Object)
        ' The loop does not stop at a match, so with duplicates the last one becomes current; with
        ' no match the list's current row is left as it was.
        For Each lsvRow As WinForm.ListViewRow In lv.Rows
            If CType(lsvRow.Tag, DataRow)("_Identify") = id Then lv.Current = lsvRow
        Next
    End Sub
#End Region

#Region "往来关系管理"
    '************往来关系取消：放弃修改，恢复按钮和输入框******************
    Public Sub 往来关系取消(ByVal e As Foxtable.ControlEventArgs)
        ' RejectChanges drops every unsaved edit to the table, including a row added but not yet
        ' saved.
        DataTables("往来关系").RejectChanges()
        e.Form.Controls("Btn_增加").Visible = True
        e.Form.Controls("Btn_修改").Visible = True
        e.Form.Controls("Btn_删除").Visible = True
        e.Form.Controls("Btn_确定").Visible = False
        e.Form.Controls("Btn_取消").Visible = False
        For Each name As String In {"Txt_关系名", "Comb_关系", "Txt_手机", "Txt_电话", "Txt_传真", "Txt_邮件", "Txt_地址"}
            e.Form.Controls(name).Enabled = False
        Next
        Tables("往来关系").AllowEdit = False
        Vars("g_EditFlag") = 0
        e.Form.Controls("Tbl_往来关系").Enabled = True
        e.Form.Controls("Tbl_往来关系").Select()
    End Sub

    Public Sub 往来关系确定(ByVal e As Foxtable.ControlEventArgs)
        ' Saving first leaves nothing for 往来关系取消 to reject, so calling it here only restores the
        ' buttons, inputs and list.
        DataTables("往来关系").Save()
        往来关系取消(e)
    End Sub
#End Region

#Region "家庭成员管理"
    Public Sub 家庭成员删除(ByVal e As Foxtable.ControlEventArgs)
        If Tables("家庭成员").Current Is Nothing Then Exit Sub
        ' Only a Yes answer deletes, and the deletion is saved at once with no 确定 step.
        If MessageBox.Show("是否删除?", "请确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Tables("家庭成员").Current.Delete()
            DataTables("家庭成员").Save()
        End If
    End Sub

    Public Sub 家庭成员确定(ByVal e As Foxtable.ControlEventArgs)
        DataTables("家庭成员").Save()
        AlHcb8cGkEeQJhpXA(e)
    End Sub
#End Region

#Region "公司信息管理"
    Public Sub 公司信息确定(ByVal e As Foxtable.ControlEventArgs)
        DataTables("公司信息").Save()
        A9nRk7iQvDbo6CMkY(e)
    End Sub
#End Region

#Region "收入支出类型管理"
    '************收入支出类型管理窗口载入******************
    ' 功能：同账户名称管理，列表按表列宽设置显示收入支出类型，按基本收支类型分组
    '**************************
    Public Sub 收入支出类型管理载入(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitWin1").SplitterDistance = 60
        Dim lv As WinForm.ListView = e.Form.Controls("LstView_收入支出类型")
        lv.StopRedraw()
        ' Groups, rows and columns are all cleared because 收入支出类型确定 calls this handler again to
        ' rebuild the list.
        lv.Groups.Clear()
        lv.Rows.Clear()
        lv.Columns.Clear()
        lv.View = System.Windows.Forms.View.Details
        lv.GridLines = True
        ' A non-empty load filter is cleared and the table reloaded so the list covers every
        ' record; with no filter, the rows already loaded are used.
        If DataTables("收入支出类型").LoadFilter > "" Then
            DataTables("收入支出类型").LoadFilter = ""
            DataTables("收入支出类型").Load(True)
        End If
        '分组：基本收支类型下拉列表中的各项
        For Each strValue As String In e.Form.Controls("Comb_基本收支类型").ComboList.Split("|")
            Dim grp As WinForm.ListViewGroup = lv.Groups.Add
            grp.Name = strValue
            grp.Text = strValue
        Next

        '列：表列宽设置中收入支出类型“显隐”为True的行
        Dim cmd As New SQLCommand
        cmd.ConnectionName = Vars("AppDBConnectName")
        cmd.CommandText = "Select * from {表列宽设置} Where [表名称]='收入支出类型' Order By [_SortKey]"
        Dim dt As DataTable = cmd.ExecuteReader()
        For Each dr As DataRow In dt.DataRows
            If dr("显隐") = True Then
                Dim colShow As WinForm.ListViewColumn = lv.Columns.Add
                colShow.Text = dr("列标题")
                colShow.Name = dr("列名")
                colShow.Width = dr("宽度")
            End If
        Next

        For Each drType As DataRow In DataTables("收入支出类型").DataRows
            Dim lsvRow As WinForm.ListViewRow = lv.Rows.Add
            For Each dr As DataRow In dt.DataRows
                ' The same 显隐 test as for the columns, so each cell written has a column of that
                ' name.
                If dr("显隐") = True Then lsvRow(dr("列名")) = drType(dr("列名"))
            Next
            lsvRow.Tag = drType
            ' The group is chosen by name, so the value must be one of the combo items added as
            ' groups above.
            lsvRow.Group = drType("基本收支类型")
        Next
        lv.ResumeRedraw()

        '选中第一行（定位记录），再按取消锁住输入框
        If lv.Rows.Count > 0 Then lv.Rows(0).Selected = True
        ' This runs on every reload, so 收入支出类型确定 needs no separate restore step.
        CType(e.Form.Controls("Btn_取消"), WinForm.Button).PerformClick()
    End Sub

    Public Sub 收入支出类型增加(ByVal e As Foxtable.ControlEventArgs)
        Tables("收入支出类型").AllowEdit = True
        ' AddNew makes the new row current, so the Current check in 收入支出类型修改 passes.
        Tables("收入支出类型").AddNew()
        收入支出类型修改(e)
        ' Set after 收入支出类型修改, which leaves 2, so adding mode (1) is what remains.
        Vars("g_EditFlag") = 1
    End Sub

    Public Sub 收入支出类型修改(ByVal e As Foxtable.ControlEventArgs)
        If Tables("收入支出类型").Current Is Nothing Then Exit Sub
        打开修改(e, "收入支出类型", "LstView_收入支出类型", {"Txt_收入支出类型", "Comb_基本收支类型", "Txt_备注"})
    End Sub

    Public Sub 收入支出类型删除(ByVal e As Foxtable.ControlEventArgs)
        Dim lv As WinForm.ListView = e.Form.Controls("LstView_收入支出类型")
        ' The row to delete comes from the list's current row, not the table's, and its record is
        ' reached through Tag.
        Dim lsvRow As WinForm.ListViewRow = lv.Current
        If lsvRow Is Nothing Then Exit Sub
        If MessageBox.Show("是否删除?", "请确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' The record and its list row are both removed before Save, so the list needs no
            ' reload.
            CType(lsvRow.Tag, DataRow).Delete()
            lsvRow.Delete()
            DataTables("收入支出类型").Save()
        End If
    End Sub

    '************收入支出类型确定：保存，重新载入列表（载入时按取消恢复按钮和输入框）******************
    Public Sub 收入支出类型确定(ByVal e As Foxtable.ControlEventArgs)
        DataTables("收入支出类型").Save()
        Dim id As Object = Tables("收入支出类型").Current("_Identify")
        收入支出类型管理载入(New Foxtable.FormEventArgs(e.Form))
        选中列表数据行(e.Form.Controls("LstView_收入支出类型"), id)
    End Sub
#End Region

#Region "流水账录入、转账录入"
    '************流水账录入窗口载入：新增一条流水账，确定时保存，取消时放弃******************
    Public Sub 流水账录入载入(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitWin1").SplitterDistance = 60
        Tables("流水账").AllowEdit = True
        ' The new entry stays unsaved until 流水账录入确定 saves the table; 发生日期 holds only the date,
        ' 记账时间 the full time.
        Dim row As Foxtable.Row = Tables("流水账").AddNew()
        row("发生日期") = Date.Today
        row("记账时间") = Now
        Vars("g_EditFlag") = 1
    End Sub

    '************转账录入窗口载入：转账的流水账类型为4，转入账户记在收支基本类型中******************
    Public Sub 转账录入载入(ByVal e As Foxtable.FormEventArgs)
        流水账录入载入(e)
        ' The load routine runs first so the new entry exists and is current before its type is
        ' set.
        Tables("流水账").Current("流水账类型") = 4
    End Sub

    Public Sub 流水账录入确定(ByVal e As Foxtable.ControlEventArgs)
        DataTables("流水账").Save()
        AakEsxfsLSSwl21Ve(e)
    End Sub

    Public Sub 转账录入确定(ByVal e As Foxtable.ControlEventArgs)
        DataTables("流水账").Save()
        ' 账户名称 is saved in the same step, so any pending account changes are written along with
        ' the transfer.
        DataTables("账户名称").Save()
        AW1M033beug45gjea(e)
    End Sub
#End Region

#Region "收支汇总明细、收支统计分析"
    '************数据筛选：收入支出表只显示开始日期到结束日期（含）之间发生的流水账******************
    Public Sub 收支数据筛选(ByVal e As Foxtable.ControlEventArgs)
        Dim dateBegin As Date = e.Form.Controls("DatePk_开始日期").Value
        Dim dateEnd As Date = e.Form.Controls("DatePk_结束日期").Value
        ' The upper bound is the day after the end date, compared with <, so entries at any time
        ' on the end date are kept: an end date D gives [发生日期] < D+1. The table name is built from
        ' the form name, so the one handler serves each form whose table is "<form
        ' name>_Tbl_收入支出".
        Tables(e.Form.Name & "_Tbl_收入支出").Filter = "[发生日期] >= #" & Format(dateBegin, "yyyy-MM-dd") & "# And [发生日期] < #" & Format(dateEnd.AddDays(1), "yyyy-MM-dd") & "#"
    End Sub
#End Region
End Module
