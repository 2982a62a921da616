' Exercises the income and expense summary windows and the statistics windows against rows the
' tests add themselves. AddLedgerRow loads 流水账 on demand, appends a dated cash income row and
' saves it, so a window opened afterwards reads that row from the store. Since the project opens
' once and rows from earlier tests stay, the assertions look for each test's own note or compare
' against sums of what is shown instead of exact counts. File dialogs are answered ahead through
' DialogAnswers, and launched files are read back from Host.Launched.
Imports SWF = System.Windows.Forms

Public Class StatisticsTests
    Public Sub New()
        TestProject.Open()
    End Sub

    ''' <summary>
    ''' The table is loaded only when absent so rows already in memory are kept. The row is saved at
    ''' once so a window's query finds it, and it is returned so a caller can change it and save
    ''' again.
    ''' </summary>
    Private Shared Function AddLedgerRow(note As String, income As Decimal) As Row
        If Not DataTables.Contains("流水账") Then DataTables.Load("流水账")
        Dim r = Tables("流水账").AddNew()
        r("发生日期") = Date.Today
        r("账户名称") = "现金"
        r("收入") = income
        r("备注") = note
        DataTables("流水账").Save()
        Return r
    End Function

    ''' <summary>Answers the next file dialog as a user does: types the file name and presses its OK button.</summary>
    <Fact>
    Sub SummaryWindowOpensOnThisMonthWithTheLedgerRows()
        AddLedgerRow("汇总明细测试", 88.5D)
        Dim f = Forms("收支汇总明细")
        f.Open()
        ' The window opens on the current month, from day 1 to DaysInMonth; for example, February
        ' of a leap year ends on the 29th.
        Assert.Equal(New Date(Today.Year, Today.Month, 1), CDate(f.Controls("DatePk_开始日期").Value))
        Assert.Equal(New Date(Today.Year, Today.Month, Date.DaysInMonth(Today.Year, Today.Month)), CDate(f.Controls("DatePk_结束日期").Value))
        Dim t = Tables("收支汇总明细_Tbl_收入支出")
        Assert.False(t.AllowEdit)
        ' The grid is read-only yet still lists the row just saved.
        Assert.Contains(t.Rows, Function(r) r("备注") = "汇总明细测试")
        f.Close()
    End Sub

    <Fact>
    Sub SummaryShowsOnlyTheRowsWithinItsDates()
        Dim older = AddLedgerRow("上月明细", 1D)
        ' One day before the first of this month is the last day of the previous month, just
        ' outside the default range.
        older("发生日期") = New Date(Today.Year, Today.Month, 1).AddDays(-1)
        DataTables("流水账").Save()
        AddLedgerRow("本月明细", 2D)
        Dim f = Forms("收支汇总明细")
        f.Open()
        ' A lambda, not a list, so each call reads the grid again after the filter changes.
        Dim notes = Function() Tables("收支汇总明细_Tbl_收入支出").Rows.Select(Function(r) CStr(r("备注"))).ToList()
        Assert.Contains("本月明细", notes())
        Assert.DoesNotContain("上月明细", notes())
        ' Setting only the start date refilters the grid, with no button press.
        f.Controls("DatePk_开始日期").Value = older("发生日期")
        Assert.Contains("上月明细", notes())
        f.Close()
    End Sub

    <Fact>
    Sub PdfExportWritesTheTitleAndTheRows()
        AddLedgerRow("导出测试行", 123.45D)
        Dim f = Forms("收支汇总明细")
        f.Open()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "明细-" & Guid.NewGuid().ToString("N") & ".pdf")
        ' Queued before the click so the save dialog the export opens receives this path.
        DialogAnswers.Answer("Save|" & file)
        f.Controls("Btn_导出PDF").PerformClick()
        f.Close()
        ' After writing the file the export launches it, so it shows as the newest entry of
        ' Host.Launched.
        Assert.Equal(file, Host.Launched(0))
        Using doc = UglyToad.PdfPig.PdfDocument.Open(file)
            Dim text = String.Join(" ", doc.GetPages().Select(Function(p) p.Text))
            Assert.Contains("账户资金流动明细", text)
            Assert.Contains("导出测试行", text)
            ' The footer text is checked against the real page count, and a first page wider than
            ' tall shows a landscape layout.
            Assert.Contains("第1页,共" & doc.NumberOfPages & "页", text)
            Assert.True(doc.GetPage(1).Width > doc.GetPage(1).Height)
        End Using
    End Sub

    <Fact>
    Sub MonthlySubtotalAddsOneGrandTotalOfTheAmounts()
        If Not DataTables.Contains("收支汇总表") Then DataTables.Load("收支汇总表")
        For Each amount In {10.5D, 20D}
            Dim r = Tables("收支汇总表").AddNew()
            r("发生日期") = Date.Today
            r("金额") = amount
        Next
        DataTables("收支汇总表").Save()
        Dim f = Forms("历史收支统计分析")
        f.Open()
        f.Controls("Btn_数据统计").PerformClick()
        ' The second click checks that the grand total is not added twice: there must be one 总计
        ' row, last in the grid, whose 金额 equals the sum over the table's rows.
        f.Controls("Btn_数据统计").PerformClick()
        Dim t = Tables("历史收支统计分析_Tbl_BaseCount")
        Dim grid = t.Grid
        ' The shared Equals compares the cell value as an Object, so cells holding dates or
        ' Nothing simply do not match.
        Dim totals = grid.Rows.Cast(Of SWF.DataGridViewRow).Where(Function(r) Equals(r.Cells("发生日期").Value, "总计")).ToList()
        Assert.Single(totals)
        Assert.Equal(grid.Rows.Count - 1, totals(0).Index)
        Assert.Equal(t.Rows.Sum(Function(r) CDec(r("金额"))), CDec(totals(0).Cells("金额").Value))
        f.Close()
    End Sub

    <Fact>
    Sub ChoosingYearAndMonthClicksTheSixButtonsInOrder()
        Dim f = Forms("历史收支统计分析")
        f.Open()
        Dim clicked As New List(Of String)
        Dim names = {"Btn_数据设置", "Btn_数据筛选", "Btn_数据统计", "Btn_生成统计表", "Btn_生成饼图", "Btn_生成饼图1"}
        For Each n In names
            Dim name = n
            Dim b As SWF.Control = f.Controls(n).BaseControl
            ' Each handler appends the name of its own button to the shared list, which records
            ' the click order.
            AddHandler b.Click, Sub() clicked.Add(name)
        Next
        ' With the month cleared, the year change alone clicks nothing. Once both are set the six
        ' buttons run, with 生成统计表 ahead of 数据统计.
        f.Controls("Comb_月").Value = Nothing
        f.Controls("Comb_年").Value = Today.Year - 1
        Assert.Empty(clicked)
        f.Controls("Comb_月").Value = 3
        Assert.Equal({"Btn_数据设置", "Btn_数据筛选", "Btn_生成统计表", "Btn_数据统计", "Btn_生成饼图", "Btn_生成饼图1"}, clicked)
        f.Close()
    End Sub
    <Fact>
    Sub ChartPrintShowsAPreviewOfTheChart()
        Dim f = Forms("收支统计分析")
        f.Open()
        Dim preview As SWF.Form = Nothing, page As Drawing.Image = Nothing
        Dim timer As New SWF.Timer With {.Interval = 200}
        ' The click does not return while the preview is open. A timer polls every 200 ms for the
        ' preview by title, takes the page image from its single PictureBox and closes it, which
        ' lets PerformClick return.
        AddHandler timer.Tick, Sub()
                                   preview = SWF.Application.OpenForms.Cast(Of SWF.Form).FirstOrDefault(Function(x) x.Text = "打印预览 - ChartBaseCount")
                                   If preview Is Nothing Then Return
                                   timer.Stop()
                                   page = AllControls(preview).OfType(Of SWF.PictureBox).Single().Image
                                   preview.Close()
                               End Sub
        timer.Start()
        f.Controls("Btn_基本账户打印").PerformClick()
        f.Close()
        Assert.NotNull(preview)
        Assert.NotNull(page)
    End Sub
    <Fact>
    Sub DockedStatisticsWindowIsAtLeast260Wide()
        Dim f = Forms("数据统计分析")
        f.Open()
        ' Three parents up from the window's panel is the docked container whose width is checked.
        Assert.Equal(260, f.Panel.Parent.Parent.Parent.Width)
        f.Close()
        Assert.False(f.Opened)
    End Sub
End Class
