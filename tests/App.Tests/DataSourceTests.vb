' Tests the data-source manager and editor windows, the function that connects a database file,
' Excel export and the unloading of a connection's tables. Every test starts with the manager open
' through the navigation window, and Dispose closes the editor. Dialogs are not shown:
' DialogAnswers queues answers in the order the code will ask, before the click or call that
' raises them. Files are temporary copies, so the project's own databases are never changed.
Imports NPOI.SS.UserModel

Public Class DataSourceTests
    Implements IDisposable

    Public Sub New()
        TestProject.Open()
        ' The manager opens from its navigation button, and the editor is closed so each test
        ' begins without it.
        Forms("系统导航窗口").Controls("Btn_数据源管理").PerformClick()
        Forms("数据源编辑窗口").Close()
    End Sub

    ''' <summary>The editor leaves its mode flag set; other windows start from 0.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Close()
        Vars("g_EditFlag") = 0
    End Sub

    Private Shared ReadOnly Property Manager As WinForm.Form
        Get
            Return Forms("数据源管理窗口")
        End Get
    End Property

    Private Shared ReadOnly Property Editor As WinForm.Form
        Get
            Return Forms("数据源编辑窗口")
        End Get
    End Property

    Private Shared Function TempFile(ext As String) As String
        ' A GUID in "N" format gives a name of 32 hex digits that no other test or earlier run
        ' uses.
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
    End Function

    ''' <summary>A copy of a database file of the opened project.</summary>
    Private Shared Function CopyOf(file As String) As String
        Dim copy = TempFile(".mdb")
        IO.File.Copy(ProjectPath & file, copy)
        Return copy
    End Function

    <Fact>
    Sub NewShowsTheDefaultsOfANewSource()
        Assert.True(Manager.Opened)
        Manager.Controls("Btn_新建").PerformClick()
        Assert.True(Editor.Opened)
        Assert.Equal("Admin", Editor.Controls("Txt_数据库用户名").Value)
        Assert.Equal("1.10", Editor.Controls("Txt_数据库版本").Value)
        Assert.Null(Editor.Controls("Txt_数据库名").Value)
        Assert.Equal("请选择数据源库类型", Editor.Controls("Comb_数据源类型").Value)
        Assert.Equal(Today, Editor.Controls("Date_Create").Value)
    End Sub

    <Fact>
    Sub EditCopiesTheCurrentRowAndNeedsOne()
        Dim t = Tables("数据库信息表")
        ' The filter leaves the one known row as the current row for the edit button to copy.
        t.Filter = "数据源名称 = '精英商务助理数据库'"
        Try
            Manager.Controls("Btn_修改").PerformClick()
            Assert.Equal("精英商务助理数据库", Editor.Controls("Txt_数据源名称").Value)
            Assert.Equal("PBASysDB.mdb", Editor.Controls("Txt_数据库名").Value)
            Assert.Equal("Access数据库", Editor.Controls("Comb_数据源类型").Value)
            Editor.Close()
            ' A filter that matches nothing leaves no current row, and then the edit button must
            ' not open the editor.
            t.Filter = "1 = 0"
            Manager.Controls("Btn_修改").PerformClick()
            Assert.False(Editor.Opened)
        Finally
            ' The filter is cleared even on failure, because the table is shared with the other
            ' tests.
            t.Filter = ""
        End Try
    End Sub

    <Fact>
    Sub AdvancedSettingsToggleTheWindowSize()
        Manager.Controls("Btn_新建").PerformClick()
        Editor.Controls("Btn_高级设置").PerformClick()
        Assert.Equal(" 高级设置↑", Editor.Controls("Btn_高级设置").Text)
        ' The expanded window is 470 by 440, centred with a height of 500. On a 1920 by 1080
        ' screen that is x = 725 and y = 290, using integer division.
        Assert.Equal(New System.Drawing.Rectangle((SysInfo.ScreenWidth - 470) \ 2, (SysInfo.ScreenHeight - 500) \ 2, 470, 440), Editor.BaseForm.Bounds)
        Editor.Controls("Btn_高级设置").PerformClick()
        Assert.Equal(340, Editor.BaseForm.Height)
    End Sub

    <Fact>
    Sub BrowsingPutsTheChosenFilesIntoTheInputs()
        Dim mdb = CopyOf("PBASysDB.mdb")
        Manager.Controls("Btn_新建").PerformClick()
        DialogAnswers.Answer("Open|" & mdb)
        Editor.Controls("Btn_浏览数据库").PerformClick()
        Assert.Equal(mdb, Editor.Controls("Txt_数据库名").Value)
        Manager.Controls("Btn_新建数据库").PerformClick()
        Dim newFile = TempFile(".mdb")
        ' The save dialog takes the path, and "OK" answers the message box that follows.
        DialogAnswers.Answer("Save|" & newFile, "OK")
        Forms("创建新数据库窗口").Controls("Btn_浏览").PerformClick()
        Assert.Equal(newFile, Forms("创建新数据库窗口").Controls("Txt_数据库文件名").Value)
        ' A cancelled dialog must leave the earlier path in the box.
        DialogAnswers.Answer("Cancel")
        Forms("创建新数据库窗口").Controls("Btn_浏览").PerformClick()
        Assert.Equal(newFile, Forms("创建新数据库窗口").Controls("Txt_数据库文件名").Value)
        Forms("创建新数据库窗口").Close()
    End Sub

    <Fact>
    Sub ExcelExportWritesTheRowsAndOpensTheFile()
        For Each ext In {".xls", ".xlsx"}
            Dim file = TempFile(ext)
            DialogAnswers.Answer("Save|" & file)
            Manager.Controls("Btn_导出Excel").PerformClick()
            ' The export must launch the written file, and it is the first launched path that is
            ' recorded.
            Assert.Equal(file, Host.Launched(0))
            Using fs As New IO.FileStream(file, IO.FileMode.Open)
                Dim sheet = WorkbookFactory.Create(fs).GetSheet("数据源设置信息")
                ' LastRowNum is zero-based with the header at row 0, so it equals the number of
                ' data rows. Column 0 holds the sequence number, starting at 1.
                Assert.Equal(DataTables("数据库信息表").DataRows.Count, sheet.LastRowNum)
                Assert.Equal("数据源名称", sheet.GetRow(0).GetCell(1).StringCellValue)
                Assert.Equal(1, sheet.GetRow(1).GetCell(0).NumericCellValue)
                Assert.Equal("精英商务助理数据库", sheet.GetRow(1).GetCell(1).StringCellValue)
            End Using
        Next
    End Sub

    <Fact>
    Sub ConnectingToAnExistingFileAddsTheConnectionOnce()
        Dim mdb = CopyOf("PBASysDB.mdb")
        Assert.True(Functions.Execute("连接到打开的数据库文件", "现有源", mdb, ""))
        Assert.True(Connections.Contains("现有源"))
        ' Once connected, the name is not connected again, even to a file that is no database.
        Dim text = TempFile(".mdb")
        IO.File.WriteAllText(text, "这不是数据库。This is plain text, not a database file.")
        Assert.True(Functions.Execute("连接到打开的数据库文件", "现有源", text, ""))
    End Sub

    <Fact>
    Sub AMissingFileAnsweredNoIsNotConnected()
        DialogAnswers.Answer("No")
        ' Answering "No" when the file is missing makes the function return False and add no
        ' connection.
        Assert.False(Functions.Execute("连接到打开的数据库文件", "丢失源", TempFile(".mdb"), ""))
        Assert.False(Connections.Contains("丢失源"))
    End Sub

    <Fact>
    Sub AMissingFileReplacedByAChosenOneIsRecorded()
        Dim t = Tables("数据库信息表").AddNew()
        t("数据源名称") = "重选源"
        t("数据库名") = "丢失.mdb"
        t.Save()
        Dim mdb = CopyOf("PBASysDB.mdb")
        ' "Yes" agrees to choose another file, and the open dialog then supplies the copy.
        DialogAnswers.Answer("Yes", "Open|" & mdb)
        Assert.True(Functions.Execute("连接到打开的数据库文件", "重选源", TempFile(".mdb"), ""))
        Assert.True(Connections.Contains("重选源"))
        Assert.Equal(mdb, Vars("DBConnectName"))
        ' The chosen path is written back to the source's row, as well as to DBConnectName.
        Assert.Equal(mdb, DataTables("数据库信息表").Find("数据源名称 = '重选源'")("数据库名"))
    End Sub

    <Fact>
    Sub AFileThatIsNoDatabaseShowsTheErrorAndIsNotConnected()
        Dim file = TempFile(".mdb")
        IO.File.WriteAllText(file, "这不是数据库，只是一段文字。This is plain text, not a database file at all.")
        ' "OK" dismisses the error message shown for the text file.
        DialogAnswers.Answer("OK")
        Assert.False(Functions.Execute("连接到打开的数据库文件", "文本源", file, ""))
        Assert.False(Connections.Contains("文本源"))
    End Sub

    <Fact>
    Sub UnloadingAConnectionLeavesNoTableOfItLoaded()
        Assert.True(Functions.Execute("连接到打开的数据库文件", "卸载源", CopyOf("Project.db"), ""))
        If Not DataTables.Contains("民族表") Then DataTables.Load("民族表")
        ' The table is moved onto the new connection, so unloading that connection must drop it.
        DataTables("民族表").ChangeConnection("卸载源")
        DialogAnswers.Answer("OK")
        Functions.Execute("卸载连接下的所有表", "卸载源")
        Assert.DoesNotContain(DataTables, Function(d) d.ConnectionName = "卸载源")
        Assert.False(DataTables.Contains("民族表"))
        Assert.False(Connections.Contains("卸载源"))
        ' Tables on other connections stay loaded.
        Assert.True(DataTables.Contains("通讯录"))
    End Sub
End Class
