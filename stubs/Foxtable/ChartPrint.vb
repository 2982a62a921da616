' Stand-in for the host's printing of a chart: a page with the chart's picture, scaled into the margins, shown in a
' print preview (from which it can be printed) or sent to the printer, after the print dialog if asked for.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace Foxtable.WinForm

    Partial Public Class Chart
        Public Sub Print(showPreview As Boolean, showDialog As Boolean)
            Dim c = BaseControl
            Using picture As New System.Drawing.Bitmap(Math.Max(1, c.Width), Math.Max(1, c.Height)), doc As New PrintDocument()
                c.DrawToBitmap(picture, New System.Drawing.Rectangle(0, 0, picture.Width, picture.Height))
                doc.DocumentName = Name
                AddHandler doc.PrintPage, Sub(s, e)
                                              Dim m = e.MarginBounds
                                              Dim k = Math.Min(m.Width / picture.Width, m.Height / picture.Height)
                                              e.Graphics.DrawImage(picture, m.X, m.Y, CSng(picture.Width * k), CSng(picture.Height * k))
                                          End Sub
                If showPreview Then
                    Using preview As New PrintPreviewDialog With {.Document = doc, .Text = Name}
                        preview.ShowDialog()
                    End Using
                ElseIf Not showDialog Then
                    doc.Print()
                Else
                    Using dialog As New PrintDialog With {.Document = doc}
                        If dialog.ShowDialog() = DialogResult.OK Then doc.Print()
                    End Using
                End If
            End Using
        End Sub
    End Class
End Namespace
