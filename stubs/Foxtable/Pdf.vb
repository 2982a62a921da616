' Stand-in for the host's PDF export of a table: Table.SavePDF writes the table's visible columns and its rows as
' the grid shows them (with total rows), laid out by the table's PrintInfo (title, subtitle, page footer and line,
' paper, landscape, fit into the page width). The PDF itself is written by the NuGet package PDFsharp.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Foxtable

    Partial Public Class Table
        Public Sub SavePDF(fileName As String)
            PdfFont.Register()
            Dim info = PrintInfo
            Dim names = VisibleColumns
            Dim widths = names.Select(Function(c) If(Cols(c).Width > 0, Cols(c).Width, 100) * 0.75).ToList()
            Dim rows = ShownRows
            Const margin = 36.0
            Dim size = PdfSharp.PageSizeConverter.ToSize(PaperSize(info.PaperKind))
            Dim pageW = If(info.LandScape, size.Height, size.Width), pageH = If(info.LandScape, size.Width, size.Height)
            Dim scale = Math.Min(1.0, If(info.FitIntoPage, (pageW - 2 * margin) / Math.Max(1.0, widths.Sum()), 1.0))
            Dim rowH = 16 * scale
            Dim tableTop = margin + 26 + If(info.SubTitle = "", 0, 18)
            Dim perPage = Math.Max(1, CInt(Math.Floor((pageH - margin - 24 - tableTop - rowH) / rowH)))
            Dim pageCount = Math.Max(1, CInt(Math.Ceiling(rows.Count / perPage)))
            Dim pen As New XPen(XColors.Gray, 0.5)
            Using doc As New PdfDocument()
                doc.Info.Title = info.Title
                ' Under Mono, PDFsharp's compressed streams come out cut short, so the streams are written plain.
                doc.Options.NoCompression = True
                doc.Options.CompressContentStreams = False
                For p = 1 To pageCount
                    Dim page = doc.AddPage()
                    page.Width = XUnit.FromPoint(pageW)
                    page.Height = XUnit.FromPoint(pageH)
                    Using gfx = XGraphics.FromPdfPage(page)
                        DrawPdfText(gfx, info.Title, 16, True, New XRect(0, margin, pageW, 24), True)
                        DrawPdfText(gfx, info.SubTitle, 10, False, New XRect(0, margin + 26, pageW, 16), True)
                        Dim header = names.Select(Function(c) _dataTable.Base.Columns(c).Caption).ToList()
                        DrawPdfRow(gfx, header, widths, scale, margin, tableTop, rowH, pen, pageW - margin, True)
                        Dim y = tableTop + rowH
                        For Each r In rows.Skip((p - 1) * perPage).Take(perPage)
                            DrawPdfRow(gfx, names.Select(Function(c) CellText(r(c), c)).ToList(), widths, scale, margin, y, rowH, pen, pageW - margin, False)
                            y += rowH
                        Next
                        Dim footerTop = pageH - margin - 16
                        If info.PageFooterLine Then gfx.DrawLine(pen, margin, footerTop - 2, pageW - margin, footerTop - 2)
                        Dim footer = info.PageFooter.Replace("[PageNo]", CStr(p)).Replace("[PageCount]", CStr(pageCount))
                        DrawPdfText(gfx, footer, 10, False, New XRect(0, footerTop, pageW, 16), True)
                    End Using
                Next
                doc.Save(fileName)
            End Using
        End Sub

        ''' <summary>One row of cells from the left margin; columns past the right edge are left out.</summary>
        Private Shared Sub DrawPdfRow(gfx As XGraphics, texts As List(Of String), widths As List(Of Double), scale As Double, x As Double, y As Double,
                                      rowH As Double, pen As XPen, right As Double, isHeader As Boolean)
            For i = 0 To texts.Count - 1
                Dim w = widths(i) * scale
                If x + w > right + 0.5 Then Exit For
                Dim cell As New XRect(x, y, w, rowH)
                If isHeader Then gfx.DrawRectangle(XBrushes.LightGray, cell)
                gfx.DrawRectangle(pen, cell)
                Dim state = gfx.Save()
                gfx.IntersectClip(cell)
                DrawPdfText(gfx, texts(i), 9 * scale, False, New XRect(x + 2, y, w - 4, rowH), isHeader)
                gfx.Restore(state)
                x += w
            Next
        End Sub

        ''' <summary>A line of text, vertically centred in the box: its Chinese runs in the Chinese font, the rest in the Latin one.</summary>
        Private Shared Sub DrawPdfText(gfx As XGraphics, text As String, size As Double, bold As Boolean, box As XRect, centre As Boolean)
            Dim runs As New List(Of KeyValuePair(Of String, XFont))
            Dim i = 0
            While i < text.Length
                Dim chinese = AscW(text(i)) >= &H2E80
                Dim n = 1
                While i + n < text.Length AndAlso (AscW(text(i + n)) >= &H2E80) = chinese
                    n += 1
                End While
                Dim font As New XFont(If(chinese, PdfFont.Chinese, PdfFont.Latin), size, If(bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
                runs.Add(New KeyValuePair(Of String, XFont)(text.Substring(i, n), font))
                i += n
            End While
            Dim x = If(centre, box.X + (box.Width - runs.Sum(Function(r) gfx.MeasureString(r.Key, r.Value).Width)) / 2, box.X)
            For Each r In runs
                gfx.DrawString(r.Key, r.Value, XBrushes.Black, New XRect(x, box.Y, box.Width, box.Height), XStringFormats.CenterLeft)
                x += gfx.MeasureString(r.Key, r.Value).Width
            Next
        End Sub

        ''' <summary>A cell's text in its column's display format.</summary>
        Private Function CellText(v As Object, col As String) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Dim fmt = CStr(_dataTable.Base.Columns(col).ExtendedProperties("Format"))
            If fmt <> "" AndAlso TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(fmt, Nothing)
            Return v.ToString()
        End Function

        Private Shared Function PaperSize(kind As System.Drawing.Printing.PaperKind) As PdfSharp.PageSize
            Dim size As PdfSharp.PageSize
            If [Enum].TryParse(kind.ToString(), size) Then Return size
            Return PdfSharp.PageSize.A4
        End Function
    End Class

    ''' <summary>The fonts of PDF exports: fontconfig's sans-serif font, and a font it lists for Chinese text.</summary>
    Friend Class PdfFont
        Implements IFontResolver
        Friend Const Latin As String = "Latin", Chinese As String = "Chinese"
        Private Shared ReadOnly Files As New Dictionary(Of String, Byte())

        Friend Shared Sub Register()
            If Files.Count > 0 Then Return
            Files(Latin) = System.IO.File.ReadAllBytes(FontConfig("fc-match", "sans-serif -f ""%{file}"""))
            Dim chineseFile = FontConfig("fc-list", ":lang=zh -f ""%{file}\n""")
            If chineseFile Is Nothing Then Throw New System.IO.FileNotFoundException("没有可显示中文的字体 (fontconfig :lang=zh)")
            Files(Chinese) = System.IO.File.ReadAllBytes(chineseFile)
            GlobalFontSettings.FontResolver = New PdfFont()
        End Sub

        ''' <summary>The first file (by name) that a fontconfig command prints.</summary>
        Private Shared Function FontConfig(command As String, args As String) As String
            Dim p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(command, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim files = p.StandardOutput.ReadToEnd().Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            p.WaitForExit()
            Return files.OrderBy(Function(f) f).FirstOrDefault()
        End Function

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(familyName, isBold, isItalic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return Files(faceName)
        End Function
    End Class
End Namespace
