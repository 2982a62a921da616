' Stand-in for the host's Excel work: the workbook reader (Foxtable.XLS) and Table.SaveExcel, both handed to
' the NuGet package NPOI (.xls through its HSSF part, .xlsx through its XSSF part).
Imports NPOI.SS.UserModel

Namespace Foxtable.XLS

    ''' <summary>A workbook read from an .xls or .xlsx file.</summary>
    Partial Public Class Book
        Public ReadOnly Property Sheets As Sheets

        Sub New(path As String)
            Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                Sheets = New Sheets(WorkbookFactory.Create(fs))
            End Using
        End Sub
    End Class

    Partial Public Class Sheets
        Private ReadOnly _book As IWorkbook
        Sub New(book As IWorkbook)
            _book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _book.NumberOfSheets
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Sheet
            Get
                Return New Sheet(_book.GetSheetAt(index))
            End Get
        End Property

        ''' <summary>A sheet by its name, or by its index when given a number.</summary>
        Default Public ReadOnly Property Item(nameOrIndex As Object) As Sheet
            Get
                If TypeOf nameOrIndex Is String Then
                    Dim s = _book.GetSheet(CStr(nameOrIndex))
                    If s Is Nothing Then Throw New ArgumentException("没有名为[" & CStr(nameOrIndex) & "]的工作表")
                    Return New Sheet(s)
                End If
                Return Item(CInt(nameOrIndex))
            End Get
        End Property
    End Class

    Partial Public Class Sheet
        Private ReadOnly _sheet As ISheet
        Sub New(sheet As ISheet)
            _sheet = sheet
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _sheet.SheetName
            End Get
        End Property

        ''' <summary>The columns in use: as many as the widest row has.</summary>
        Public ReadOnly Property Cols As SheetCols
            Get
                Dim n = 0
                For i = _sheet.FirstRowNum To _sheet.LastRowNum
                    Dim r = _sheet.GetRow(i)
                    If r IsNot Nothing Then n = Math.Max(n, CInt(r.LastCellNum))
                Next
                Return New SheetCols(n)
            End Get
        End Property

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Cell
            Get
                Dim r = _sheet.GetRow(row)
                Return New Cell(If(r Is Nothing, Nothing, r.GetCell(col)))
            End Get
        End Property
    End Class

    Partial Public Class SheetCols
        Public ReadOnly Property Count As Integer
        Sub New(count As Integer)
            Me.Count = count
        End Sub
    End Class

    Partial Public Class Cell
        Private ReadOnly _cell As ICell
        Sub New(cell As ICell)
            _cell = cell
        End Sub

        ''' <summary>The cell's value: String, Double, Date or Boolean; Nothing for an empty cell.</summary>
        Public ReadOnly Property Value As Object
            Get
                If _cell Is Nothing Then Return Nothing
                Dim type = If(_cell.CellType = CellType.Formula, _cell.CachedFormulaResultType, _cell.CellType)
                Select Case type
                    Case CellType.String : Return _cell.StringCellValue
                    Case CellType.Boolean : Return _cell.BooleanCellValue
                    Case CellType.Numeric
                        If DateUtil.IsCellDateFormatted(_cell) Then Return DateUtil.GetJavaDate(_cell.NumericCellValue)
                        Return _cell.NumericCellValue
                End Select
                Return Nothing
            End Get
        End Property
    End Class
End Namespace

Namespace Foxtable

    Partial Public Class Table
        ''' <summary>Writes the table's columns and rows to a new workbook (.xlsx by the extension, else .xls) as one sheet.
        ''' RowNumber: a first column numbering the rows; CellStyle: the title row in bold; VisibleOnly: only the rows
        ''' the table shows, else all rows of its data table.</summary>
        Public Sub SaveExcel(fileName As String, sheetName As String, flags As SaveExcelFlags)
            Dim book As IWorkbook = If(fileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase),
                New NPOI.XSSF.UserModel.XSSFWorkbook(), DirectCast(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook))
            Dim sheet = book.CreateSheet(sheetName)
            Dim dateStyle = book.CreateCellStyle()
            dateStyle.DataFormat = book.CreateDataFormat().GetFormat("yyyy-mm-dd hh:mm:ss")
            Dim titleStyle = book.CreateCellStyle()
            If flags.CellStyle Then
                Dim font = book.CreateFont()
                font.IsBold = True
                titleStyle.SetFont(font)
            End If
            Dim cols = VisibleColumns
            Dim first = If(flags.RowNumber, 1, 0)
            Dim title = sheet.CreateRow(0)
            For j = 0 To cols.Count - 1
                Dim c = title.CreateCell(first + j)
                c.SetCellValue(DataTable.Base.Columns(cols(j)).Caption)
                c.CellStyle = titleStyle
            Next
            Dim rows = If(flags.VisibleOnly, Me.Rows.Select(Function(r) r.DataRow), DataTable.DataRows.AsEnumerable()).ToList()
            For i = 0 To rows.Count - 1
                Dim line = sheet.CreateRow(i + 1)
                If flags.RowNumber Then line.CreateCell(0).SetCellValue(i + 1)
                For j = 0 To cols.Count - 1
                    Dim v = rows(i)(cols(j))
                    If v Is Nothing Then Continue For
                    Dim c = line.CreateCell(first + j)
                    Select Case True
                        Case TypeOf v Is Date : c.SetCellValue(CDate(v)) : c.CellStyle = dateStyle
                        Case TypeOf v Is Boolean : c.SetCellValue(CBool(v))
                        Case TypeOf v Is String : c.SetCellValue(CStr(v))
                        Case IsNumeric(v) : c.SetCellValue(CDbl(v))
                        Case Else : c.SetCellValue(CStr(v))
                    End Select
                Next
            Next
            Using fs As New System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                book.Write(fs)
            End Using
        End Sub
    End Class
End Namespace
