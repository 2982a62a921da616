' Drives the import window 导入数据表窗口 with workbooks made by NPOI and a real file dialog. xUnit
' builds a new instance for each test, so the constructor opens the test project and the window
' afresh every time. ChooseFile queues the dialog answer and presses Btn_选择文件. OpenSheetList then
' lets the window fill Comb_表单 with sheet names. Choosing a sheet fills the TblImport preview with
' one row per title of that sheet.
Imports NPOI.SS.UserModel

Public Class ImportTests
    Private ReadOnly _form As WinForm.Form

    Public Sub New()
        TestProject.Open()
        _form = Forms("导入数据表窗口")
        _form.Open()
    End Sub

    ''' <summary>A workbook of two sheets whose title rows are given.</summary>
    Private Shared Function Workbook(ext As String, ParamArray titles As String()()) As String
        ' A GUID file name keeps the workbooks of different tests apart in the shared temp folder.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
        ' Only ".xlsx" gets the XSSF format; any other extension gets binary HSSF. DirectCast
        ' gives both branches of If the common IWorkbook type.
        Dim book As IWorkbook = If(ext = ".xlsx", New NPOI.XSSF.UserModel.XSSFWorkbook(), DirectCast(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook))
        For s = 0 To titles.Length - 1
            Dim sheet = book.CreateSheet("表" & (s + 1))
            Dim row = sheet.CreateRow(0)
            For i = 0 To titles(s).Length - 1
                row.CreateCell(i).SetCellValue(titles(s)(i))
            Next
            ' Every sheet also gets one data row under its titles, so each sheet has two rows in
            ' all.
            sheet.CreateRow(1).CreateCell(0).SetCellValue("张三")
        Next
        Using fs As New IO.FileStream(file, IO.FileMode.Create)
            book.Write(fs)
        End Using
        Return file
    End Function

    Private Sub ChooseFile(file As String)
        Assert.True(TestProject.Reachable(_form.Controls("Btn_选择文件").BaseControl))
        ' The answer is queued before the click because PerformClick does not return while the
        ' modal dialog is open. The timer in DialogAnswers types the path and presses Open from
        ' inside the dialog's loop.
        DialogAnswers.Answer("Open|" & file)
        _form.Controls("Btn_选择文件").PerformClick()
        ' The chosen path must come back unchanged in Txt_导入文件.
        Assert.Equal(file, _form.Controls("Txt_导入文件").Value)
    End Sub

    ''' <summary>Opens the sheet list as the keyboard does, lets the window finish what that starts and closes the list;
    ''' returns whether the list was open.</summary>
    Private Function OpenSheetList() As Boolean
        Dim box As System.Windows.Forms.ComboBox = _form.Controls("Comb_表单").BaseControl
        box.DroppedDown = True
        ' DoEvents lets the window handle the messages that opening the list queues before the
        ' result is read.
        System.Windows.Forms.Application.DoEvents()
        OpenSheetList = box.DroppedDown
        box.DroppedDown = False
    End Function

    <Fact>
    Sub ChoosingASheetListsItsTitlesAndMatchesEqualNames()
        ' Two sheets: 表1 with three titles and 表2 with two; only 表1 is chosen below.
        ChooseFile(Workbook(".xls", {"手机", "地址", "备注"}, {"甲", "乙"}))
        Assert.True(OpenSheetList())
        Dim combo As WinForm.ComboBox = _form.Controls("Comb_表单")
        Assert.Equal({"表1", "表2"}, combo.Items.Cast(Of Object).Select(Function(x) CStr(x)).ToArray())
        ' Each row of the list is high enough to show its name in the window's font.
        Dim box As System.Windows.Forms.ComboBox = combo.BaseControl
        Assert.All(combo.Items.Cast(Of String), Sub(x) Assert.InRange(System.Windows.Forms.TextRenderer.MeasureText(x, box.Font).Height, 1, box.ItemHeight))
        combo.SelectedIndex = 0
        Dim t As Foxtable.Table = _form.Controls("TblImport").Table
        ' Each title of 表1 becomes one preview row, in the order of its cells.
        Assert.Equal({"手机", "地址", "备注"}, t.Rows.Select(Function(r) CStr(r("来源字段"))).ToArray())
        ' 接收字段 is filled only where a title equals a field name: 手机 and 备注 match, while 地址 stays
        ' Nothing.
        Assert.Equal({"手机", Nothing, "备注"}, t.Rows.Select(Function(r) CStr(r("接收字段"))).ToArray())
        Assert.Equal({"来源字段", "接收字段"}, t.Grid.Columns.Cast(Of System.Windows.Forms.DataGridViewColumn).Select(Function(c) c.HeaderText).ToArray())
        ' ExtendLastCol: the last column reaches the grid's right edge.
        Assert.InRange(t.Grid.GetColumnDisplayRectangle(t.Grid.Columns("接收字段").Index, False).Right, t.Grid.DisplayRectangle.Right - 2, t.Grid.DisplayRectangle.Right)
        Assert.IsType(Of System.Windows.Forms.DataGridViewComboBoxColumn)(t.Grid.Columns("接收字段"))
        Assert.Equal(3, t.Grid.Rows.Count)
        ' ComboList is one "|"-separated string, so a whole name is looked for between separators.
        ' 手机 is offered and 节点编号 is not.
        Assert.Contains("|手机|", t.Cols("接收字段").ComboList)
        Assert.DoesNotContain("|节点编号|", t.Cols("接收字段").ComboList)
        _form.Controls("Btn_增加").PerformClick()
        ' Btn_增加 adds one row to the three the preview already holds.
        Assert.Equal(4, t.Rows.Count)
    End Sub

    <Fact>
    Sub ChoosingAnotherFileClearsTheSheetAndThePreview()
        ChooseFile(Workbook(".xlsx", {"手机"}))
        OpenSheetList()
        _form.Controls("Comb_表单").SelectedIndex = 0
        ' The single title of the .xlsx gives a single preview row.
        Assert.Equal(1, _form.Controls("TblImport").Table.Rows.Count)
        ChooseFile(Workbook(".xls", {"电话"}))
        ' A second file resets the sheet choice to Nothing and empties the preview.
        Assert.Null(_form.Controls("Comb_表单").Value)
        Assert.Equal(0, _form.Controls("TblImport").Table.Rows.Count)
    End Sub

    <Fact>
    Sub AnEmptyFileNameLeavesTheSheetListUnopened()
        ' With an empty file name, opening the list must not reload it, so the placed item 旧表
        ' stays the only one, and Btn_增加 must add no row.
        _form.Controls("Txt_导入文件").Value = ""
        _form.Controls("Comb_表单").Items.Clear()
        _form.Controls("Comb_表单").Items.Add("旧表")
        OpenSheetList()
        Assert.Equal(1, _form.Controls("Comb_表单").Items.Count)
        _form.Controls("Btn_增加").PerformClick()
        Assert.Equal(0, _form.Controls("TblImport").Table.Rows.Count)
    End Sub

    <Fact>
    Sub HelpHandsTheImportPageToTheDesktop()
        _form.Controls("Btn_帮助").PerformClick()
        ' Launched(0) is the path handed to the desktop: ProjectPath joined with a relative path
        ' that uses forward slashes. That file must exist.
        Assert.Equal(ProjectPath & "通讯录使用说明/通讯录导入.htm", Host.Launched(0))
        Assert.True(IO.File.Exists(Host.Launched(0)))
    End Sub
End Class
