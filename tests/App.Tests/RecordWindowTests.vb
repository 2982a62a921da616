' Drives the record windows through their buttons and checks both the in-memory tables and,
' through SQL counts on 精英商务助理数据库, what reached the database. The theories run one pattern over
' several windows. A column is named like its input control without the four-character prefix, and
' a window with a ListView has its rows chosen through that list instead of the table's Position.
' Dialogs are answered by DialogAnswers calls queued before the click that opens them. Names come
' from Unique, so rows stored by earlier runs or other tests never match the counts. Dispose
' restores g_EditFlag and unloads 公司信息 after every test.
Imports System.Windows.Forms

''' <summary>The record windows: currencies, accounts, income/expense types, ledger, relations, family members, companies.</summary>
Public Class RecordWindowTests
    Implements IDisposable

    Public Sub New()
        TestProject.Open()
    End Sub

    ''' <summary>Leaves the start-up state that other tests look at: no edit flag, 公司信息 not loaded.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Vars("g_EditFlag") = 0
        If DataTables.Contains("公司信息") Then DataTables.Unload("公司信息")
    End Sub

    Private Shared Function Ctl(form As String, name As String) As Object
        ' Returns Object so callers reach Value, Enabled, PerformClick and the other wrapper
        ' members by late binding.
        Return Forms(form).Controls(name)
    End Function

    Private Shared Function LedgerCount(filter As String) As Long
        ' The filter goes into the SQL unchanged, so a value containing a quote must be doubled
        ' first, as DeleteAccountWithLedger does with quoted.
        Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = "Select Count(*) From {流水账} Where " & filter}
        Return CLng(cmd.ExecuteScalar())
    End Function

    Private Shared Function StoredCount(table As String, col As String, value As String) As Long
        ' The value is put between single quotes without escaping, so it must contain none. Names
        ' from Unique never do.
        Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = "Select Count(*) From {" & table & "} Where [" & col & "] = '" & value & "'"}
        Return CLng(cmd.ExecuteScalar())
    End Function

    Private Shared Function Unique(prefix As String) As String
        ' The prefix plus the first six lowercase hex digits of a new GUID, for example 存 followed
        ' by six characters from 0-9 and a-f.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    ''' <summary>Makes the row current as a user does: in the window's list where it has one, else in its table.</summary>
    Private Shared Sub Choose(form As String, table As String, list As String, r As Foxtable.Row)
        If list Is Nothing Then
            ' Without a list, the row becomes current by its position in the table's view.
            Tables(table).Position = Tables(table).FindRow(r.DataRow)
        Else
            Dim lv As WinForm.ListView = Ctl(form, list)
            ' Each ListView row carries its DataRow in Tag. The one whose _Identify equals the
            ' row's becomes current, as a click on it would.
            lv.Current = lv.Rows.First(Function(x) CType(x.Tag, Foxtable.DataRow)("_Identify") = r("_Identify"))
        End If
    End Sub

    <Theory>
    <InlineData("货币类型管理", "货币类型", "Txt_货币名称", Nothing)>
    <InlineData("账户名称管理", "账户名称", "Txt_账户名称", "LstViewAccount")>
    <InlineData("往来关系管理", "往来关系", "Txt_关系名", Nothing)>
    <InlineData("家庭成员管理", "家庭成员", "Txt_家庭成员", Nothing)>
    <InlineData("收入支出类型管理", "收入支出类型", "Txt_收入支出类型", "LstView_收入支出类型")>
    Sub AddConfirmStoresTheRecordAndAddCancelStoresNothing(form As String, table As String, input As String, list As String)
        ' Substring(4) strips "Txt_", so Txt_货币名称 gives the column 货币名称.
        Dim col = input.Substring(4), kept = Unique("存"), dropped = Unique("弃")
        Forms(form).Open()
        Try
            ' Two passes: the first types kept and confirms with Btn_确定, and the second types
            ' dropped and cancels with Btn_取消. After either button, the input must be locked and
            ' Btn_增加 shown again.
            For Each stepSpec In {({kept, "Btn_确定"}), ({dropped, "Btn_取消"})}
                Ctl(form, "Btn_增加").PerformClick()
                Ctl(form, input).Value = stepSpec(0)
                Ctl(form, stepSpec(1)).PerformClick()
                Assert.False(Ctl(form, input).Enabled)
                Assert.True(Ctl(form, "Btn_增加").Visible)
            Next
            ' Only the confirmed name reaches the database.
            Assert.Equal(1L, StoredCount(table, col, kept))
            Assert.Equal(0L, StoredCount(table, col, dropped))
            ' A window with a list also shows the confirmed row as current.
            If list IsNot Nothing Then Assert.Equal(kept, CType(Ctl(form, list), WinForm.ListView).Current(col))
        Finally
            Forms(form).Close()
        End Try
    End Sub

    <Theory>
    <InlineData("货币类型管理", "货币类型", "Txt_货币名称", Nothing)>
    <InlineData("账户名称管理", "账户名称", "Txt_账户名称", "LstViewAccount")>
    <InlineData("收入支出类型管理", "收入支出类型", "Txt_收入支出类型", "LstView_收入支出类型")>
    Sub EditConfirmStoresTheChangedRecord(form As String, table As String, input As String, list As String)
        Dim col = input.Substring(4), before = Unique("旧"), after = Unique("新")
        Dim r = Tables(table).AddNew()
        r(col) = before
        ' The row is saved before the window opens, so both the window and the SQL count start
        ' from the stored before value.
        DataTables(table).Save()
        Forms(form).Open()
        Try
            Choose(form, table, list, r)
            Ctl(form, "Btn_修改").PerformClick()
            ' Btn_修改 must load the current row's value into the input and unlock it.
            Assert.Equal(before, Ctl(form, input).Text)
            Assert.True(Ctl(form, input).Enabled)
            Ctl(form, input).Value = after
            Ctl(form, "Btn_确定").PerformClick()
            ' Confirming changes the row in place: no row with before remains, and exactly one
            ' with after exists.
            Assert.Equal(0L, StoredCount(table, col, before))
            Assert.Equal(1L, StoredCount(table, col, after))
            If list IsNot Nothing Then Assert.Equal(after, CType(Ctl(form, list), WinForm.ListView).Current(col))
        Finally
            Forms(form).Close()
        End Try
    End Sub

    <Theory>
    <InlineData("家庭成员管理", "家庭成员", "家庭成员", Nothing)>
    <InlineData("收入支出类型管理", "收入支出类型", "收入支出类型", "LstView_收入支出类型")>
    Sub DeleteAsksAndDeletesTheStoredRecord(form As String, table As String, col As String, list As String)
        Dim name = Unique("删")
        Dim r = Tables(table).AddNew()
        r(col) = name
        DataTables(table).Save()
        Forms(form).Open()
        Try
            Choose(form, table, list, r)
            ' Yes is queued before Btn_删除 opens its modal question.
            DialogAnswers.Answer("Yes")
            Ctl(form, "Btn_删除").PerformClick()
            Assert.Equal(0L, StoredCount(table, col, name))
            ' The deleted name must also be gone from the list's rows.
            If list IsNot Nothing Then Assert.DoesNotContain(CType(Ctl(form, list), WinForm.ListView).Rows, Function(x) x(col) = name)
        Finally
            Forms(form).Close()
        End Try
    End Sub

    <Fact>
    Sub CompanyConfirmStoresTheNewCompanyAndCloses()
        Dim name = Unique("公司")
        Forms("公司信息管理").Open()
        Ctl("公司信息管理", "Btn_增加").PerformClick()
        ' The name is written to the table's current row directly, not through a control of the
        ' window.
        Tables("公司信息").Current("单位名") = name
        Ctl("公司信息管理", "Btn_确定").PerformClick()
        ' Btn_确定 closes the window after storing the new company.
        Assert.False(Forms("公司信息管理").Opened)
        Assert.Equal(1L, StoredCount("公司信息", "单位名", name))
    End Sub

    ''' <summary>Types into a control as the keyboard does: one WM_CHAR message a character.</summary>
    Private Shared Sub TypeInto(c As System.Windows.Forms.Control, text As String)
        ' WndProc is protected, so it is called by reflection.
        Dim wndProc = GetType(System.Windows.Forms.Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each ch In text
            ' Each character is sent as wParam of a message built for the control's handle.
            ' Reading Handle creates the window if it does not exist yet.
            wndProc.Invoke(c, New Object() {Message.Create(c.Handle, &H102, New IntPtr(AscW(ch)), IntPtr.Zero)})
        Next
    End Sub

    <Fact>
    Sub AnItemTypedAfterAddIsStoredAlsoAfterACorrection()
        Dim names = {Unique("工资"), Unique("奖金")}
        Forms("收入支出类型管理").Open()
        Try
            For Each name In names
                Ctl("收入支出类型管理", "Btn_增加").PerformClick()
                Ctl("收入支出类型管理", "Txt_收入支出类型").Value = name
                ' Types 收入, then "x", then backspace (ChrW(8)), so the box ends on 收入 after a
                ' correction.
                TypeInto(Ctl("收入支出类型管理", "Comb_基本收支类型").BaseControl, "收入x" & ChrW(8))
                Ctl("收入支出类型管理", "Btn_确定").PerformClick()
            Next
            ' Both names are joined into one IN list, and each must be stored with 基本收支类型 = 收入.
            Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = "Select Count(*) From {收入支出类型} Where [基本收支类型] = '收入' And [收入支出类型] In ('" & String.Join("','", names) & "')"}
            Assert.Equal(2L, CLng(cmd.ExecuteScalar()))
        Finally
            Forms("收入支出类型管理").Close()
        End Try
    End Sub

    <Fact>
    Sub LedgerAndTransferEntriesOpenOnANewRowThatConfirmStores()
        Dim from = Unique("转出"), target = Unique("转入")
        Forms("流水账录入").Open()
        ' The entry window opens on a new row dated today.
        Assert.Equal(Date.Today, CDate(Tables("流水账").Current("发生日期")))
        Ctl("流水账录入", "Comb_账户名称").Value = from
        Ctl("流水账录入", "Txt_收入").Value = "12"
        Ctl("流水账录入", "Btn_确定").PerformClick()
        Assert.False(Forms("流水账录入").Opened)
        ' Btn_确定 closes the window and stores one ledger row for the account with 收入 12.
        Assert.Equal(1L, LedgerCount("[账户名称] = '" & from & "' And [收入] = 12"))
        Forms("转账录入").Open()
        Ctl("转账录入", "Comb_账户名称").Value = from
        Ctl("转账录入", "Comb_转入账户").Value = target
        Ctl("转账录入", "Txt_支出").Value = "5"
        Ctl("转账录入", "Btn_确定").PerformClick()
        Assert.False(Forms("转账录入").Opened)
        ' A transfer is stored as one ledger row with 流水账类型 4. Its 收支基本类型 holds the receiving
        ' account and 支出 holds the amount, here 5.
        Assert.Equal(1L, LedgerCount("[账户名称] = '" & from & "' And [收支基本类型] = '" & target & "' And [流水账类型] = 4 And [支出] = 5"))
    End Sub

    <Fact>
    Sub CurrencyAddWritesTheNewRowAndCancelRejectsIt()
        ' The window is opened through the navigation button, not by Forms(...).Open.
        Forms("系统导航窗口").Controls("Btn_货币类型").PerformClick()
        Try
            Dim t = Tables("货币类型")
            Dim count = t.Rows.Count
            Ctl("货币类型管理", "Btn_增加").PerformClick()
            ' Btn_增加 adds one row to the table and stamps its 创建时间 within the last minute.
            Assert.Equal(count + 1, t.Rows.Count)
            Assert.InRange(CDate(t.Current("创建时间")), Now.AddMinutes(-1), Now)
            Assert.True(Ctl("货币类型管理", "Txt_货币名称").Enabled)
            Assert.Null(Ctl("货币类型管理", "Txt_货币名称").Value)
            Assert.True(Ctl("货币类型管理", "Btn_确定").Visible)
            Assert.False(Ctl("货币类型管理", "Btn_增加").Visible)
            ' Txt_创建时间 shows the same stamp as the row, formatted to the second.
            Assert.Equal(CDate(t.Current("创建时间")).ToString("yyyy年MM月dd日 HH:mm:ss"), Ctl("货币类型管理", "Txt_创建时间").Text)
            Ctl("货币类型管理", "Txt_货币名称").Value = "测试币"
            Ctl("货币类型管理", "Txt_汇率").Value = "0.91"
            ' Input values write straight through to the current row, with 0.91 stored as a
            ' number.
            Assert.Equal("测试币", t.Current("货币名称"))
            Assert.Equal(0.91, CDbl(t.Current("汇率")))
            Ctl("货币类型管理", "Btn_取消").PerformClick()
            ' Cancel removes the added row, locks the name input again and turns AllowEdit off.
            Assert.Equal(count, t.Rows.Count)
            Assert.False(Ctl("货币类型管理", "Txt_货币名称").Enabled)
            Assert.True(Ctl("货币类型管理", "Btn_增加").Visible)
            Assert.False(t.AllowEdit)
        Finally
            Forms("货币类型管理").Close()
        End Try
    End Sub

    Private Shared Function AddAccount(name As String, kind As String) As Foxtable.Row
        Dim r = Tables("账户名称").AddNew()
        r("账户名称") = name
        r("基本账户") = kind
        ' Decimal amounts. 当前金额 1234.5 is later expected in the list as the "C" format gives it in
        ' the current culture.
        r("初始金额") = 10D
        r("当前金额") = 1234.5D
        DataTables("账户名称").Save()
        Return r
    End Function

    Private Shared Function AccountRow(name As String) As WinForm.ListViewRow
        Dim lv As WinForm.ListView = Ctl("账户名称管理", "LstViewAccount")
        ' Matches by account name and returns Nothing when no row has it, which the delete test
        ' checks.
        Return lv.Rows.FirstOrDefault(Function(x) CType(x.Tag, Foxtable.DataRow)("账户名称") = name)
    End Function

    <Fact>
    Sub AccountListGroupsAccountsAndShowsTheConfiguredColumns()
        Dim name = "现金账户" & Guid.NewGuid().ToString("N").Substring(0, 6)
        AddAccount(name, "现金")
        Forms("账户名称管理").Open()
        Try
            Dim lv As WinForm.ListView = Ctl("账户名称管理", "LstViewAccount")
            ' Three groups are expected, and the new account must fall in 现金.
            Assert.Equal(3, lv.Groups.Count)
            Dim list = CType(lv.BaseControl, System.Windows.Forms.ListView)
            ' The list's columns are identified by Name in this order.
            Assert.Equal({"账户名称", "账户币种", "初始金额", "当前金额", "备注"}, list.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Name).ToArray())
            Dim row = AccountRow(name)
            Assert.Equal("现金", row.Group)
            Assert.Equal(1234.5D.ToString("C"), row("当前金额"))
            lv.Current = row
            ' Choosing a list row makes the same row current in 账户名称.
            Assert.Equal(name, Tables("账户名称").Current("账户名称"))
            Ctl("账户名称管理", "Btn_增加").PerformClick()
            ' Opening the drop-down is expected to leave the three kinds in ComboList, separated
            ' by "|".
            Ctl("账户名称管理", "Comb_基本账户").OpenDropDown()
            Assert.Equal("现金|银行卡|信用卡", Ctl("账户名称管理", "Comb_基本账户").ComboList)
            ' While adding, the list is disabled and the new row has no name but a fresh 创建时间.
            Assert.False(lv.Enabled)
            Assert.Null(Tables("账户名称").Current("账户名称"))
            Assert.InRange(CDate(Tables("账户名称").Current("创建时间")), Now.AddMinutes(-1), Now)
            Ctl("账户名称管理", "Btn_取消").PerformClick()
            Assert.True(lv.Enabled)
            ' Cancel re-enables the list and leaves no pending change in 账户名称.
            Assert.False(DataTables("账户名称").HasChanges)
        Finally
            Forms("账户名称管理").Close()
        End Try
    End Sub

    Private Shared Sub DeleteAccountWithLedger(keepLedger As Boolean)
        ' The name contains an apostrophe, so every SQL filter below uses quoted, where it is
        ' doubled.
        Dim name = "O'删" & Guid.NewGuid().ToString("N").Substring(0, 6)
        AddAccount(name, "银行卡")
        ' Three ledger rows: two name the account in 账户名称 with type 1, and one names it in 收支基本类型
        ' with type 4, the form a transfer takes.
        For Each spec In {New Object() {"账户名称", 1}, New Object() {"账户名称", 1}, New Object() {"收支基本类型", 4}}
            Dim r = Tables("流水账").AddNew()
            r(CStr(spec(0))) = name
            r("流水账类型") = spec(1)
        Next
        DataTables("流水账").Save()
        Dim quoted = name.Replace("'", "''")
        Forms("账户名称管理").Open()
        Try
            CType(Ctl("账户名称管理", "LstViewAccount"), WinForm.ListView).Current = AccountRow(name)
            ' Two dialogs in turn: Yes to deleting the account, then the second answer decides the
            ' ledger rows. No keeps them, and Yes deletes them.
            DialogAnswers.Answer("Yes", If(keepLedger, "No", "Yes"))
            Ctl("账户名称管理", "Btn_删除").PerformClick()
            ' The deleted account's row is gone from the list.
            Assert.Null(AccountRow(name))
            Dim lv As WinForm.ListView = Ctl("账户名称管理", "LstViewAccount")
            Assert.Contains(lv.Current, lv.Rows)
            ' The list moves to another row, and that row's DataRow is also the current row of
            ' 账户名称.
            Assert.Same(Tables("账户名称").Current.DataRow, lv.Current.Tag)
            Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = "Select Count(*) From {账户名称} Where [账户名称] = '" & quoted & "'"}
            Assert.Equal(0L, CLng(cmd.ExecuteScalar()))
            ' On No, both account rows and the transfer row remain (2 and 1); on Yes, none remain.
            Assert.Equal(If(keepLedger, 2L, 0L), LedgerCount("[账户名称] = '" & quoted & "'"))
            Assert.Equal(If(keepLedger, 1L, 0L), LedgerCount("[收支基本类型] = '" & quoted & "' And [流水账类型] = 4"))
        Finally
            Forms("账户名称管理").Close()
        End Try
    End Sub

    <Fact>
    Sub DeletingAnAccountDeletesItsLedgerRowsOnYes()
        DeleteAccountWithLedger(False)
    End Sub

    <Fact>
    Sub DeletingAnAccountKeepsItsLedgerRowsOnNo()
        DeleteAccountWithLedger(True)
    End Sub

    <Fact>
    Sub IncomeTypeCancelRejectsTheEditAndLocksTheInputs()
        Forms("收入支出类型管理").Open()
        Try
            Dim t = Tables("收入支出类型")
            Dim count = t.Rows.Count
            t.AllowEdit = True
            ' AllowEdit is set by hand and the row is added straight to the table, not through
            ' Btn_增加, so Cancel must undo a row it did not create.
            t.AddNew()
            Ctl("收入支出类型管理", "Txt_收入支出类型").Value = "餐饮"
            Ctl("收入支出类型管理", "Btn_取消").PerformClick()
            Assert.Equal(count, t.Rows.Count)
            ' Cancel also turns AllowEdit off and locks the input again.
            Assert.False(t.AllowEdit)
            Assert.False(Ctl("收入支出类型管理", "Txt_收入支出类型").Enabled)
            Assert.True(Ctl("收入支出类型管理", "Btn_增加").Visible)
        Finally
            Forms("收入支出类型管理").Close()
        End Try
    End Sub

    <Fact>
    Sub LedgerWindowShowsTheLastMonthAndEntryCancelClosesIt()
        Forms("流水账管理").Open()
        Try
            Assert.Equal(Date.Today, Ctl("流水账管理", "DatePk_结束日期").Value)
            ' The ledger window's range ends today and starts 31 days earlier, and 收入 uses the
            ' currency format "C".
            Assert.Equal(Date.Today.AddDays(-31), Ctl("流水账管理", "DatePk_开始日期").Value)
            Assert.Equal("C", DataTables("流水账").DataCols("收入").Format)
        Finally
            Forms("流水账管理").Close()
        End Try
        Dim t = Tables("流水账")
        Dim count = t.Rows.Count
        Forms("流水账录入").Open()
        ' Opening the entry window adds one new row to 流水账.
        Assert.Equal(count + 1, t.Rows.Count)
        Ctl("流水账录入", "Comb_收入支出类型").Value = "工资"
        Assert.Equal("工资", t.Current("收入支出类型"))
        Ctl("流水账录入", "Comb_收支基本类型").Value = "收入"
        ' Choosing a 收支基本类型 clears the 收入支出类型 already set on the row.
        Assert.Null(t.Current("收入支出类型"))
        Ctl("流水账录入", "Btn_返回").PerformClick()
        Assert.False(Forms("流水账录入").Opened)
        ' 返回 closes the window, removes the new row and sets g_EditFlag back to 0.
        Assert.Equal(count, t.Rows.Count)
        Assert.Equal(0, Vars("g_EditFlag"))
    End Sub

    <Fact>
    Sub RelationEditUnlocksTheInputsOfTheCurrentRelation()
        Dim name = "关系" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim r = Tables("往来关系").AddNew()
        r("关系名") = name
        DataTables("往来关系").Save()
        Forms("系统导航窗口").Controls("Btn_往来关系").PerformClick()
        Try
            ' The saved row is made current by its Index, and its name must show in the
            ' still-locked input.
            Tables("往来关系").Position = r.Index
            Assert.Equal(name, Ctl("往来关系管理", "Txt_关系名").Text)
            Assert.False(Ctl("往来关系管理", "Txt_关系名").Enabled)
            ' Btn_修改 unlocks both inputs, disables the table, shows 确定, sets g_EditFlag to 2 and
            ' turns AllowEdit on.
            Ctl("往来关系管理", "Btn_修改").PerformClick()
            Assert.True(Ctl("往来关系管理", "Txt_关系名").Enabled)
            Assert.True(Ctl("往来关系管理", "Comb_关系").Enabled)
            Assert.False(Ctl("往来关系管理", "Tbl_往来关系").Enabled)
            Assert.True(Ctl("往来关系管理", "Btn_确定").Visible)
            Assert.Equal(2, Vars("g_EditFlag"))
            Assert.True(Tables("往来关系").AllowEdit)
        Finally
            Forms("往来关系管理").Close()
            ' AllowEdit is reset in Finally so that it does not carry over into later tests.
            Tables("往来关系").AllowEdit = False
        End Try
    End Sub

    <Fact>
    Sub RelationDeleteWithNoRowShownDeletesNothing()
        Forms("系统导航窗口").Controls("Btn_往来关系").PerformClick()
        Try
            ' A filter that matches no row leaves nothing shown. The delete, even answered Yes,
            ' must then change nothing.
            Tables("往来关系").Filter = "[关系名] = '无此关系'"
            Ctl("往来关系管理", "Tbl_往来关系").Select()
            DialogAnswers.Answer("Yes")
            Ctl("往来关系管理", "Btn_删除").PerformClick()
            Assert.False(DataTables("往来关系").HasChanges)
        Finally
            Tables("往来关系").Filter = ""
            Forms("往来关系管理").Close()
        End Try
    End Sub

    <Fact>
    Sub RelationWidthSettingsRegisterEveryColumnAlsoTheHiddenOnes()
        Forms("系统导航窗口").Controls("Btn_往来关系").PerformClick()
        Try
            ' Width settings are written to 表列宽设置 when the button is pressed, before the window
            ' closes.
            Ctl("往来关系管理", "Btn_列宽设置").PerformClick()
        Finally
            Forms("往来关系管理").Close()
        End Try
        Dim cmd As New SQLCommand With {.ConnectionName = "精英商务助理数据库", .CommandText = "Select * From {表列宽设置} Where [表名称] = '往来关系' Order By [_SortKey]"}
        Dim rows = cmd.ExecuteReader().DataRows.ToList()
        ' One row for each column of 往来关系, in _SortKey order, including columns hidden in the
        ' grid. Each is stored as shown, with width 100.
        Assert.Equal({"关系名", "关系", "手机", "电话", "传真", "邮件", "地址", "创建时间", "更新时间"}, rows.Select(Function(r) CStr(r("列名"))).ToArray())
        Assert.All(rows, Sub(r)
                             Assert.True(CBool(r("显隐")))
                             Assert.Equal(100L, CLng(r("宽度")))
                         End Sub)
    End Sub

    <Fact>
    Sub CurrencyDeleteAsksAndDeletesTheCurrentRow()
        Dim r = Tables("货币类型").AddNew()
        r("货币名称") = "待删币"
        ' A throwaway row is saved so the delete has a stored row to act on.
        DataTables("货币类型").Save()
        Forms("系统导航窗口").Controls("Btn_货币类型").PerformClick()
        Try
            Tables("货币类型").Position = r.Index
            DialogAnswers.Answer("Yes")
            Ctl("货币类型管理", "Btn_删除").PerformClick()
            ' The delete only marks the row Deleted without saving it. RejectChanges in Finally
            ' restores the row.
            Assert.Equal(Foxtable.DataRowState.Deleted, r.DataRow.RowState)
        Finally
            Forms("货币类型管理").Close()
            DataTables("货币类型").RejectChanges()
        End Try
    End Sub

    <Fact>
    Sub FamilyMemberAddWritesTheNewRowAndCancelRejectsIt()
        Forms("家庭成员管理").Open()
        Try
            Dim t = Tables("家庭成员")
            Dim count = t.Rows.Count
            Ctl("家庭成员管理", "Btn_增加").PerformClick()
            Assert.Equal(count + 1, t.Rows.Count)
            Assert.InRange(CDate(t.Current("创建时间")), Now.AddMinutes(-1), Now)
            Assert.True(Ctl("家庭成员管理", "DatePk_生日").Enabled)
            Assert.True(Ctl("家庭成员管理", "Btn_取消").Visible)
            Ctl("家庭成员管理", "Txt_家庭成员").Value = "小明"
            ' The date picker writes its date to 生日 of the current row.
            Ctl("家庭成员管理", "DatePk_生日").Value = #2010-05-01#
            Assert.Equal("小明", t.Current("家庭成员"))
            Assert.Equal(#2010-05-01#, t.Current("生日"))
            Ctl("家庭成员管理", "Btn_取消").PerformClick()
            ' Cancel removes the added row, locks the name input and re-enables the table.
            Assert.Equal(count, t.Rows.Count)
            Assert.False(Ctl("家庭成员管理", "Txt_家庭成员").Enabled)
            Assert.True(Ctl("家庭成员管理", "Tbl_家庭成员").Enabled)
        Finally
            Forms("家庭成员管理").Close()
        End Try
    End Sub

    <Fact>
    Sub CompanyAddStampsTheReadOnlyCreationDate()
        Forms("公司信息管理").Open()
        Try
            Ctl("公司信息管理", "Btn_增加").PerformClick()
            Dim t = Tables("公司信息")
            Assert.InRange(CDate(t.Current("创建日期")), Now.AddMinutes(-1), Now)
            ' 创建日期 is stamped on add and cannot be edited.
            Assert.False(t.Cols("创建日期").AllowEdit)
            Dim grid As DataGridView = Ctl("公司信息管理", "公司信息记录窗口").BaseControl
            ' The record grid tags each of its rows with a column name. The value is in the second
            ' cell, formatted to the second.
            Dim line = grid.Rows.Cast(Of DataGridViewRow).First(Function(x) CStr(x.Tag) = "创建日期")
            Assert.Equal(CDate(t.Current("创建日期")).ToString("yyyy年MM月dd日 HH:mm:ss"), line.Cells(1).Value)
        Finally
            ' Cancel runs in Finally so the added row is dropped even when a check fails. It must
            ' also close the window and leave no pending change.
            Ctl("公司信息管理", "Btn_取消").PerformClick()
        End Try
        Assert.False(Forms("公司信息管理").Opened)
        Assert.False(DataTables("公司信息").HasChanges)
    End Sub
End Class
