' Stand-in for the host's main window: a tab with a grid per loaded table, a status bar, and a menu
' that opens each form of the project by name (the project's own ribbon menu is not here).
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Class MainWindow
        Inherits System.Windows.Forms.Form
        Public ReadOnly Property ApplicationMenu As New AppMenu()
        Public ReadOnly Property QAT As New QuickAccessToolbar()
        Private ReadOnly _tabs As New TabControl With {.Dock = DockStyle.Fill}
        Private ReadOnly _status As New StatusStrip()
        Private ReadOnly _message3 As New ToolStripStatusLabel() With {.Spring = True, .TextAlign = Drawing.ContentAlignment.MiddleRight}
        Private ReadOnly _menu As New MenuStrip()
        Private ReadOnly _formsMenu As New ToolStripMenuItem("窗口")

        Sub New()
            Text = "Foxtable"
            Width = 1000
            Height = 700
            _status.Items.Add(_message3)
            _menu.Items.Add(_formsMenu)
            Controls.Add(_tabs)
            Controls.Add(_status)
            Controls.Add(_menu)
            MainMenuStrip = _menu
            AddHandler _formsMenu.DropDownOpening, Sub() FillFormsMenu()
        End Sub

        Private Sub FillFormsMenu()
            _formsMenu.DropDownItems.Clear()
            For Each formName In Host.Project.FormDefs.Keys.OrderBy(Function(k) k)
                Dim n = formName
                _formsMenu.DropDownItems.Add(n, Nothing, Sub() Host.Forms(n).Open())
            Next
        End Sub

        Public Property StatusMessage As String
            Get
                Return _message3.Text
            End Get
            Set(value As String)
                _message3.Text = value
            End Set
        End Property

        Public Property TableCaptionVisible As Boolean
            Get
                Return _tabs.Appearance = TabAppearance.Normal
            End Get
            Set(value As Boolean)
                _tabs.ItemSize = If(value, New Drawing.Size(0, 20), New Drawing.Size(0, 1))
                _tabs.SizeMode = If(value, TabSizeMode.Normal, TabSizeMode.Fixed)
            End Set
        End Property

        ''' <summary>True: the project's menu (its tables and forms); False: the host's own.</summary>
        Public Sub ShowUserMenu(user As Boolean)
            _formsMenu.Visible = user
        End Sub

        Friend Sub AddTable(t As Table)
            Dim page As New TabPage(t.Name) With {.Name = t.Name, .Tag = t}
            page.Controls.Add(t.Grid)
            _tabs.TabPages.Add(page)
        End Sub

        Friend Sub RemoveTable(t As Table)
            If _tabs.TabPages.ContainsKey(t.Name) Then _tabs.TabPages.RemoveByKey(t.Name)
        End Sub

        Friend Sub ShowTable(t As Table)
            If _tabs.TabPages.ContainsKey(t.Name) Then _tabs.SelectedTab = _tabs.TabPages(t.Name)
        End Sub

        Friend ReadOnly Property ShownTable As Table
            Get
                Return If(_tabs.SelectedTab Is Nothing, Nothing, DirectCast(_tabs.SelectedTab.Tag, Table))
            End Get
        End Property
    End Class
End Namespace
