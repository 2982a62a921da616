''' <summary>
''' Checks what opening the project sets up, and a few windows and handlers that the start makes
''' reachable. Each test's constructor calls TestProject.Open, which opens the project copy only on
''' its first call, so every test shares one started program and sees what earlier tests left in it.
''' The tests read globals, connections, forms and tables from the host and drive controls directly.
''' Where a handler has no public trigger, they use reflection.
''' </summary>
Public Class StartTests
    Public Sub New()
        TestProject.Open()
    End Sub

    <Fact>
    Sub OpeningTheProjectRunsTheStartUp()
        Assert.Equal("2.00 Build20250329", Vars("AppVersion"))
        Assert.Equal(0, Vars("g_EditFlag"))
        Assert.True(Connections.Contains("精英商务助理数据库"))
        Assert.Equal("精英商务助理数据库", Vars("AppDBConnectName"))
        Assert.True(Forms("系统导航窗口").Opened)
        ' The main caption is AppTitle, then two spaces, then text that includes the version.
        Assert.Contains("2.00 Build20250329", BaseMainForm.Text)
        Assert.StartsWith(Vars("AppTitle") & "  ", BaseMainForm.Text)
        Assert.True(Functions.Execute("中文字母判断", "中"))
    End Sub

    <Fact>
    Sub CancelledTablesLoadOnDemand()
        ' Two tables are not in memory after the start while 通讯录 is, so the cancelled ones must
        ' fill with stored rows when DataTables.Load asks for them.
        Assert.False(DataTables.Contains("民族表"))
        Assert.False(DataTables.Contains("缺省表列宽设置"))
        Assert.True(DataTables.Contains("通讯录"))
        DataTables.Load("民族表")
        Assert.True(DataTables("民族表").DataRows.Count > 0)
    End Sub

    <Fact>
    Sub AboutWindowShowsTheVersion()
        Forms("系统导航窗口").Controls("Btn_关于我们").PerformClick()
        Assert.True(Forms("关于我们窗口").Opened)
        Assert.Equal("2.00 Build20250329 标准版", Forms("关于我们窗口").Controls("LblVersion").Text)
        ' Labels have no public click, so their protected OnClick is raised through
        ' TestProject.Raise, and each click adds an entry to Host.Launched.
        TestProject.Raise(Forms("关于我们窗口").Controls("Lbl_邮件").BaseControl, "OnClick", EventArgs.Empty)
        Assert.Equal("mailto:service@support.example", Host.Launched(0))
        TestProject.Raise(Forms("关于我们窗口").Controls("Lbl_网站").BaseControl, "OnClick", EventArgs.Empty)
        TestProject.Raise(Forms("关于我们窗口").Controls("Lbl_合作伙伴").BaseControl, "OnClick", EventArgs.Empty)
        ' After the website and then the partner clicks, the first two entries come in
        ' partner-then-website order, so Host.Launched holds the newest launch at index 0.
        Assert.Equal({"http://www.partner.example", "http://www.vendor.example/"}, Host.Launched.Take(2).ToArray())
        Forms("关于我们窗口").Close()
    End Sub

    <Fact>
    Sub TrayMenuOpenRestoresTheMainWindow()
        ' Xvfb has no window manager to minimise a window: the Resize handler gets a minimised window as sender.
        Dim part006 = Type.GetType("UserCode, Part006")
        ' The handler is a shared method of UserCode in Part006, invoked with Nothing as target.
        ' The sender's WindowState, not the main form's, makes it hide the main form and show the
        ' tray icon.
        part006.GetMethod("Basemainform_Resize").Invoke(Nothing, New Object() {New System.Windows.Forms.Form With {.WindowState = System.Windows.Forms.FormWindowState.Minimized}, EventArgs.Empty})
        Assert.False(BaseMainForm.Visible)
        Assert.True(CType(part006.GetField("NotifyIcon").GetValue(Nothing), System.Windows.Forms.NotifyIcon).Visible)
        Dim menu As System.Windows.Forms.ContextMenuStrip = part006.GetField("NotifyContextMenu").GetValue(Nothing)
        ' The 打开 item must undo both steps: the main form is shown again and the icon hidden.
        menu.Items.Cast(Of System.Windows.Forms.ToolStripItem).First(Function(i) i.Text = "打开").PerformClick()
        Assert.True(BaseMainForm.Visible)
        Assert.False(CType(part006.GetField("NotifyIcon").GetValue(Nothing), System.Windows.Forms.NotifyIcon).Visible)
    End Sub

    <Fact>
    Sub StatusBarClockWritesTheTime()
        Functions.Execute("状态栏显示时间")
        ' The format yyyy年MM月dd日 yields 11 characters (4+1+2+1+2+1), so comparing the first 11 of
        ' Message3 checks the date and ignores the time after it.
        Assert.Equal(Now.ToString("yyyy年MM月dd日"), RibbonMenu.StatusBar.Message3.Substring(0, 11))
    End Sub
End Class
