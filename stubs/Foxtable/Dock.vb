' Stand-in for the host's docked windows: a form whose definition names a side (dock="Left"/"Right") opens inside
' the main window, in a tab of a docking container on that side, as wide as the form's definition says.
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Class MainWindow
        Friend Sub DockForm(f As System.Windows.Forms.Form, side As String)
            f.TopLevel = False
            f.FormBorderStyle = FormBorderStyle.None
            f.Dock = DockStyle.Fill
            Dim page As New TabPage(f.Text)
            page.Controls.Add(f)
            Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
            tabs.TabPages.Add(page)
            Dim container As New Panel With {.Dock = CType([Enum].Parse(GetType(DockStyle), side), DockStyle), .Width = f.Width}
            container.Controls.Add(tabs)
            Controls.Add(container)
            container.BringToFront()
            AddHandler f.FormClosed, Sub() container.Dispose()
            f.Show()
        End Sub
    End Class
End Namespace
