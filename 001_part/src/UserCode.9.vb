' Creates the two memo RichTextBox editors at run time, MemoText docked in PanelMemo and
' MemoListText in the first panel of SplitWinMemo, and attaches the HandleMemoText_* handlers to
' both. The names must stay as they are, since 备忘录编辑框 finds the editors by them. KeyUp and KeyDown
' arrive as WinForms arguments and are wrapped in Foxtable.KeyEventArgs for the handlers. Clicking
' 按钮不可用 last puts the form in its idle state once both editors exist.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm
Imports Foxtable.RibbonMenu

Partial Public Module UserCode

    Public Sub MemoManage_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        '建立两个备忘录编辑框,并挂上全局模块中的编辑框事件
        Dim MemoText As New System.Windows.Forms.RichTextBox()
        Dim MemoListText As New System.Windows.Forms.RichTextBox()

        MemoText.Name = "MemoText"
        MemoText.Dock = DockStyle.Fill
        MemoListText.Name = "MemoListText"
        MemoListText.Dock = DockStyle.Fill
        e.Form.Controls("PanelMemo").BaseControl.Controls.Add(MemoText)
        e.Form.Controls("SplitWinMemo").Panel1.BaseControl.Controls.Add(MemoListText)

        For Each RichEdit As System.Windows.Forms.RichTextBox In New System.Windows.Forms.RichTextBox() {MemoText, MemoListText}
            AddHandler RichEdit.TextChanged, AddressOf HandleMemoText_Changed
            AddHandler RichEdit.Enter, AddressOf HandleMemoText_Enter
            ' The lambda wraps the arguments; nothing is copied back for KeyUp, unlike KeyDown
            ' below.
            AddHandler RichEdit.KeyUp, Sub(sender As Object, Args As System.Windows.Forms.KeyEventArgs) HandleMemoText_KeyUp(sender, New Foxtable.KeyEventArgs(Args))
            ' The handler's SuppressKeyPress goes back to the editor, so Ctrl+W types nothing.
            AddHandler RichEdit.KeyDown, Sub(sender As Object, Args As System.Windows.Forms.KeyEventArgs)
                                             Dim KeyArgs As New Foxtable.KeyEventArgs(Args)
                                             HandleMemoText_KeyDown(sender, KeyArgs)
                                             Args.SuppressKeyPress = KeyArgs.SuppressKeyPress
                                         End Sub
            AddHandler RichEdit.LinkClicked, AddressOf HandleMemoText_LinkClicked
            AddHandler RichEdit.MouseDown, AddressOf HandleMemoText_MouseDown
        Next

        '默认非编辑状态:保存和取消按钮不可用
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("按钮不可用")
        btn.PerformClick()
    End Sub

End Module
