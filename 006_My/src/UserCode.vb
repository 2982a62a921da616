' Shared state and event handlers for a Foxtable project: module-level fields hold application
' settings, key strings, tree-node selections for the address book and memo views, and font
' settings, all readable from every script. The memo handlers find the active rich text box from
' the memo form's selected tab each time they run. They then copy its text into the current 备忘录
' row, select all, open links, or set up the right-click menu. InitNotifyIcon wires a tray icon,
' its menu and the main form's Resize event; minimizing hides the main form and shows the icon,
' while a double-click or 打开 restores the form maximized and hides the icon again. Option Compare
' Text makes the = and > string comparisons here case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.RibbonMenu
Imports Foxtable.WinForm

'用户通用代码，定义在此模块内的所有方法，都可以在所有的脚本中使用
Public Module UserCode
    Public AppName As String = "科远精英商务助理系统"
    Public ProjName As String = "MelneVan"
    Public bReleaseVersion As Boolean = True
    Public SysDBConnectName As String = "精英商务助理数据库"
    Public SysDBFileName As String = "PBASysDB.mdb"
    Public SysConfigFile As String = "MelneVan.ini"
    Public SysDBVersion As String = "1.10"
    Public SysDBPassWord As String = "<DB_PASSWORD>"
    Public AppMutex As System.Threading.Mutex
    Public bHasLogin As Boolean
    Public WidthSetTblName As String
    Public InitDBConnectName As String = ""

    Public EncryptKey1 As String = "<ENCRYPT_KEY_1>"
    Public EncryptKey2 As String = "<ENCRYPT_KEY_2>"

    Public DBEncryptKey1 As String = "<DB_ENCRYPT_KEY_1>"
    Public DBEncryptKey2 As String = "<DB_ENCRYPT_KEY_2>"

    Public SoftUserEncryptKey1 As String = "<SOFT_USER_ENCRYPT_KEY_1>"
    Public SoftUserEncryptKey2 As String = "<SOFT_USER_ENCRYPT_KEY_2>"

    Public SoftEncryptKey1 As String = "<SOFT_ENCRYPT_KEY_1>"
    Public SoftEncryptKey2 As String = "<SOFT_ENCRYPT_KEY_2>"

    ''' <summary>
    ''' Set once, when the module's fields are initialized, so it records when the run started
    ''' rather than the current time.
    ''' </summary>
    Public gRunDateTime As DateTime = Now()
    Public frmFinance As Foxtable.WinForm.Form = Nothing
    Public TblFinance As String = ""


    ''' <summary>
    ''' Tags a pending node operation as none, cut, copy or modify; AddrOperateFlag and
    ''' MemoOperateFlag below each hold one value and both start at None_Record.
    ''' </summary>
    Public Enum OperateRec As Integer
        None_Record = 0
        Cut_Record = 1
        '复制
        Copy_Record = 2
        Modify_Record = 3
    End Enum

    Public AddrOperateFlag As OperateRec = OperateRec.None_Record
    Public MemoOperateFlag As OperateRec = OperateRec.None_Record
    Public CurrentAddrNode As Foxtable.WinForm.TreeNode
    Public CurrentAddrNodeType As String
    Public CurrentAddrNodeID As Integer

    ''' <summary>
    ''' Created up front so scripts can add to it without a null check; being shared by every
    ''' script, its contents persist until something clears them.
    ''' </summary>
    Public CurrentAddrNodeIDSet As List(Of Integer) = New List(Of Integer)
    Public AddrTabIndex As Integer = 1
    Public ImportParentID As Integer = -1
    Public MemoTextFontName As String = "宋体"
    Public MemoTextFontSize As Single = 9.0
    Public MemoTextFontStyle As Integer = 0
    Public UserTextFontName As String = "宋体"
    Public UserTextFontSize As Single = 9.0
    Public UserTextFontStyle As FontStyle = FontStyle.Regular

    '用户备忘录管理
    Public CurrentMemoNode As Foxtable.WinForm.TreeNode
    Public CurrentMemoNodeType As String
    Public CurrentMemoNodeID As Integer
    Public CurrentMemoNodeIDSet As List(Of Integer) = New List(Of Integer)
    Public MemoTabIndex As Integer = 1

    Public FNavBarIndex As Int32 = -1
    Public ProcAddrNode As Foxtable.WinForm.TreeNode
    Public ProcAddrNodeType As String
    Public ProcAddrNodeID As Integer
    Public ProcMemoNode As Foxtable.WinForm.TreeNode
    Public ProcMemoNodeType As String
    Public ProcMemoNodeID As Integer
    Public ProcFinanceType As Integer = -1
    Public ProcDayBookType As Integer = -1
    Public ProcCountType As Integer = -1

    Public SaveExportYear As Integer
    Public SaveExportMonth As Integer

    ''' <summary>
    ''' Created when the module initializes but has no icon, text or menu until InitNotifyIcon sets
    ''' them.
    ''' </summary>
    Public NotifyIcon As System.Windows.Forms.NotifyIcon = New System.Windows.Forms.NotifyIcon()
    Public NotifyContextMenu As ContextMenuStrip = New ContextMenuStrip()

    ''' <summary>
    ''' Keeps the current 备忘录 row in step with the editor. It does nothing unless the memo form is
    ''' open, a row is current and the editor has focus, so text loaded into an unfocused box is not
    ''' written back. If the text already matches, only 更新日期 is stamped; otherwise the text column
    ''' is overwritten. Either way, the 按钮可用 button is clicked so its Click handlers run.
    ''' </summary>
    Public Sub HandleMemoText_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        If OO_00oOO.Forms("备忘录管理").Opened Then
            Dim TabControlMemo As Foxtable.WinForm.TabControl = OO_00oOO.Forms("备忘录管理").Controls("备忘录页面")
            Dim MemoTextControl As System.Windows.Forms.RichTextBox

            ' Tab 0 hosts the editor inside SplitWinMemo's first panel; any other tab uses the
            ' editor in PanelMemo. KeyDown and MouseDown repeat the same choice.
            If TabControlMemo.SelectedIndex = 0 Then
                MemoTextControl = OO_00oOO.Forms("备忘录管理").Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
            Else
                MemoTextControl = OO_00oOO.Forms("备忘录管理").Controls("PanelMemo").BaseControl.Controls("MemoText")
            End If

            ' And evaluates both operands, so Focused is read even when no row is current; the
            ' editor was already resolved, so that read has something to act on.
            If Not OO_00oOO.Tables("备忘录").Current Is Nothing And MemoTextControl.Focused Then
                If OO_00oOO.Tables("备忘录").Current("备忘录文本内容") = MemoTextControl.Text Then

                    OO_00oOO.Tables("备忘录").Current("更新日期") = System.DateTime.Now

                Else
                    OO_00oOO.Tables("备忘录").Current("备忘录文本内容") = MemoTextControl.Text
                End If
                Dim btn As Foxtable.WinForm.Button = OO_00oOO.Forms("备忘录管理").Controls("按钮可用")
                btn.PerformClick()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Entering the editor clicks Btn_字体样式 so its handler runs for the newly active box; KeyUp
    ''' below runs the same handler again after every key release.
    ''' </summary>
    Public Sub HandleMemoText_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        If OO_00oOO.Forms("备忘录管理").Opened Then

            Dim btn As Foxtable.WinForm.Button = OO_00oOO.Forms("备忘录管理").Controls("Btn_字体样式")
            btn.PerformClick()
        End If
    End Sub

    Public Sub HandleMemoText_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        If OO_00oOO.Forms("备忘录管理").Opened Then

            Dim btn As Foxtable.WinForm.Button = OO_00oOO.Forms("备忘录管理").Controls("Btn_字体样式")
            btn.PerformClick()
        End If
    End Sub
    '键盘CTRL+W全选
    Public Sub HandleMemoText_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If OO_00oOO.Forms("备忘录管理").Opened AndAlso e.Control AndAlso e.KeyCode = Keys.W Then
            Dim TabControlMemo As Foxtable.WinForm.TabControl = OO_00oOO.Forms("备忘录管理").Controls("备忘录页面")
            Dim MemoTextControl As System.Windows.Forms.RichTextBox
            If TabControlMemo.SelectedIndex = 0 Then
                MemoTextControl = OO_00oOO.Forms("备忘录管理").Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
            Else
                MemoTextControl = OO_00oOO.Forms("备忘录管理").Controls("PanelMemo").BaseControl.Controls("MemoText")
            End If
            MemoTextControl.SelectAll()
            ' Stops the W keystroke from also reaching the box as typed input after the selection
            ' is made.
            e.SuppressKeyPress = True
        End If

    End Sub

    '链接单击事件
    Public Sub HandleMemoText_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs)
        Dim Link As String = e.LinkText
        Dim oProcess As New Foxtable.Process()
        If Link.IndexOf("://") > 0 Then
            oProcess.FileName = Link
            oProcess.Start()
        Else
            If Link.IndexOf(".") > 0 Then
                oProcess.FileName = "http://" + Link
                oProcess.Start()
            Else
                MessageBox.Show("超链接地址格式不对", AppName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a right click acts, and only when a context menu named 文本框菜单 exists; the loop checks by
    ''' name so the indexed lookups below run only when that menu is present.
    ''' </summary>
    Public Sub HandleMemoText_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Right Then


            Dim hasCtxMenu As Boolean = False
            For Each ctxmenu As Foxtable.RibbonMenu.ContextMenu In OO_00oOO.ContextMenus
                If ctxmenu.Name = "文本框菜单" Then
                    hasCtxMenu = True
                    Exit For
                End If
            Next
            If Not hasCtxMenu Then Return
            Dim ctxcmdCopy, ctxcmdCut, ctxcmdPaste, ctxcmdUndo As Foxtable.RibbonMenu.ContextCommand
            Dim MemoTextControl As System.Windows.Forms.RichTextBox
            ctxcmdCopy = OO_00oOO.ContextMenus("文本框菜单").Items("复制")
            ctxcmdPaste = OO_00oOO.ContextMenus("文本框菜单").Items("粘贴")
            ctxcmdCut = OO_00oOO.ContextMenus("文本框菜单").Items("剪切")
            ctxcmdUndo = OO_00oOO.ContextMenus("文本框菜单").Items("撤销")

            Dim TabControlMemo As Foxtable.WinForm.TabControl = OO_00oOO.Forms("备忘录管理").Controls("备忘录页面")
            If TabControlMemo.SelectedIndex = 0 Then
                MemoTextControl = OO_00oOO.Forms("备忘录管理").Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
            Else
                MemoTextControl = OO_00oOO.Forms("备忘录管理").Controls("PanelMemo").BaseControl.Controls("MemoText")
            End If
            ' Paste is enabled only when the clipboard holds non-empty text; copy and cut need a
            ' selection, and undo needs the box's undo history.
            If Clipboard.GetText > "" Then
                ctxcmdPaste.Enabled = True
            Else
                ctxcmdPaste.Enabled = False
            End If

            If MemoTextControl.SelectionLength > 0 Then
                ctxcmdCopy.Enabled = True
                ctxcmdCut.Enabled = True
            Else
                ctxcmdCopy.Enabled = False
                ctxcmdCut.Enabled = False
            End If

            If MemoTextControl.CanUndo Then
                ctxcmdUndo.Enabled = True
            Else
                ctxcmdUndo.Enabled = False
            End If


            ' The menu is shown against the container of the active editor, at the X and Y from
            ' the editor's own mouse event.
            If TabControlMemo.SelectedIndex = 0 Then
                OO_00oOO.ContextMenus("文本框菜单").Show(OO_00oOO.Forms("备忘录管理").Controls("SplitWinMemo").Panel1, e.X, e.Y)
            Else
                OO_00oOO.ContextMenus("文本框菜单").Show(OO_00oOO.Forms("备忘录管理").Controls("PanelMemo"), e.X, e.Y)
            End If
        End If


    End Sub


    ''' <summary>
    ''' Call once at startup, because each call adds three more menu items and another Resize
    ''' handler. The icon starts hidden and appears only when Basemainform_Resize sees a minimize.
    ''' All three items share NotifyMenu_Click, which tells them apart by their captions.
    ''' </summary>
    Public Sub InitNotifyIcon()
        NotifyIcon.BalloonTipText = "科远精英个人商务助理"
        NotifyIcon.BalloonTipTitle = "科远精英个人商务助理"
        NotifyIcon.Text = "科远精英个人商务助理"
        NotifyIcon.Icon = New Icon(OO_00oOO.ProjectPath + "Images\ECSPBA.ico")
        NotifyIcon.Visible = False
        AddHandler NotifyIcon.DoubleClick, New EventHandler(AddressOf NotifyIcon_DoubleClick)

        Dim OpenItem As ToolStripMenuItem = New ToolStripMenuItem("打开", OO_00oOO.GetImage(OO_00oOO.ProjectPath + "\Images\Open_16.png"))
        Dim AboutItem As ToolStripMenuItem = New ToolStripMenuItem("关于", OO_00oOO.GetImage(OO_00oOO.ProjectPath + "\Images\Menu_AboutUs_32.png"))
        Dim ExitItem As ToolStripMenuItem = New ToolStripMenuItem("退出", OO_00oOO.GetImage(OO_00oOO.ProjectPath + "\Images\BtnExit_16.png"))
        AddHandler OpenItem.Click, New EventHandler(AddressOf NotifyMenu_Click)
        AddHandler AboutItem.Click, New EventHandler(AddressOf NotifyMenu_Click)
        AddHandler ExitItem.Click, New EventHandler(AddressOf NotifyMenu_Click)
        NotifyContextMenu.Items.Add(OpenItem)
        NotifyContextMenu.Items.Add(AboutItem)
        NotifyContextMenu.Items.Add(ExitItem)
        NotifyIcon.ContextMenuStrip = NotifyContextMenu
        AddHandler OO_00oOO.BaseMainForm.Resize, New EventHandler(AddressOf Basemainform_Resize)

    End Sub

    Private Sub NotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        OO_00oOO.BaseMainForm.Visible = True
        OO_00oOO.BaseMainForm.WindowState = FormWindowState.Maximized
        NotifyIcon.Visible = False
    End Sub

    Public Sub NotifyMenu_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' sender is late-bound, so .Text is resolved at run time. The branches match the captions
        ' set in InitNotifyIcon, so renaming a caption there needs the matching string changed
        ' here.
        Dim menutext As Object = sender.Text
        If menutext = "打开" Then
            If OO_00oOO.Forms("关于我们窗口").Opened Then
                OO_00oOO.Forms("关于我们窗口").Close()
            End If
            OO_00oOO.BaseMainForm.Visible = True
            OO_00oOO.BaseMainForm.WindowState = FormWindowState.Maximized
            NotifyIcon.Visible = False
        ElseIf menutext = "关于" Then
            If Not OO_00oOO.Forms("关于我们窗口").Opened Then
                OO_00oOO.Forms("关于我们窗口").Open(2147483647, 2147483647)
            End If
        ElseIf menutext = "退出" Then
            ' Closes the about window first so it does not stay open while the project exits.
            If OO_00oOO.Forms("关于我们窗口").Opened Then
                OO_00oOO.Forms("关于我们窗口").Close()
            End If
            Syscmd.Project.Exit()
        End If
    End Sub
    ''' <summary>
    ''' Minimizing hides the main form and shows the tray icon; NotifyIcon_DoubleClick and the 打开
    ''' item reverse this by restoring the form maximized and hiding the icon.
    ''' </summary>
    Public Sub Basemainform_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Dim state As Object = sender.WindowState
        If (state = FormWindowState.Minimized) Then
            OO_00oOO.BaseMainForm.Visible = False
            NotifyIcon.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' WithEvents lets Handles clauses on these fields follow whichever button is assigned to them.
    ''' </summary>
    Public WithEvents BtnShowDayTime As C1.Win.C1Ribbon.RibbonButton
    Public WithEvents BtnShowUser As C1.Win.C1Ribbon.RibbonButton
    Public WithEvents BtnShowDBInfo As C1.Win.C1Ribbon.RibbonButton
End Module
