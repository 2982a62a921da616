' Stand-in for the host's printing of a chart: the chart's picture scaled into the margins of a page. The preview is
' a window showing that page, whose 打印 button sends it to the printer (a device: after the print dialog if asked for).
Imports System.Drawing
Imports System.Drawing.Printing
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    Partial Public Class Chart
        Public Sub Print(showPreview As Boolean, showDialog As Boolean)
            Dim c = BaseControl
            Using picture As New Bitmap(Math.Max(1, c.Width), Math.Max(1, c.Height))
                c.DrawToBitmap(picture, New Rectangle(0, 0, picture.Width, picture.Height))
                If Not showPreview Then
                    SendToPrinter(picture, showDialog)
                    Return
                End If
                ' An A4 sheet at 100 pixels an inch with one-inch margins, as the printer's page bounds are given.
                Using page As New Bitmap(827, 1169), preview As New SWF.Form With {.Text = "打印预览 - " & Name, .Width = 700, .Height = 900, .StartPosition = SWF.FormStartPosition.CenterScreen}
                    Using g = Graphics.FromImage(page)
                        g.Clear(Color.White)
                        DrawScaled(g, picture, New Rectangle(100, 100, 627, 969))
                    End Using
                    Dim printButton As New SWF.Button With {.Text = "打印", .Dock = SWF.DockStyle.Top}
                    AddHandler printButton.Click, Sub() SendToPrinter(picture, showDialog)
                    preview.Controls.Add(New SWF.PictureBox With {.Image = page, .Dock = SWF.DockStyle.Fill, .SizeMode = SWF.PictureBoxSizeMode.Zoom})
                    preview.Controls.Add(printButton)
                    preview.ShowDialog()
                End Using
            End Using
        End Sub

        Private Shared Sub DrawScaled(g As Graphics, picture As Bitmap, bounds As Rectangle)
            Dim k = Math.Min(bounds.Width / picture.Width, bounds.Height / picture.Height)
            g.DrawImage(picture, bounds.X, bounds.Y, CSng(picture.Width * k), CSng(picture.Height * k))
        End Sub

        Private Sub SendToPrinter(picture As Bitmap, showDialog As Boolean)
            Using doc As New PrintDocument With {.DocumentName = Name}
                AddHandler doc.PrintPage, Sub(s, e) DrawScaled(e.Graphics, picture, e.MarginBounds)
                If showDialog Then
                    Using dialog As New SWF.PrintDialog With {.Document = doc}
                        If dialog.ShowDialog() <> SWF.DialogResult.OK Then Return
                    End Using
                End If
                doc.Print()
            End Using
        End Sub
    End Class
End Namespace
