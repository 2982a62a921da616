' Stand-in for the host's record windows: the record grid (one line per column of the current row), the grid
' styles of a table (CurrentRow, Focus, EmptyArea, Normal) and form themes.
Imports System.Drawing
Imports System.Windows.Forms
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Partial Public Class Table
        ''' <summary>The table's columns, shown or hidden (not the system columns), as Cols lists them.</summary>
        Friend ReadOnly Property ColumnNames As List(Of String)
            Get
                Return _dataTable.Base.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.ColumnName).Where(Function(n) Not n.StartsWith("_")).ToList()
            End Get
        End Property
    End Class

    Partial Public Class Table
        ''' <summary>Colours the current row (style "CurrentRow") and its focused cell (style "Focus").</summary>
        Private Sub FormatCell(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex <> Position Then Return
            Dim focused = _grid.CurrentCell IsNot Nothing AndAlso _grid.CurrentCell.ColumnIndex = e.ColumnIndex
            Dim name = If(focused AndAlso _styles.ContainsKey("Focus"), "Focus", "CurrentRow")
            If Not _styles.ContainsKey(name) Then Return
            Dim style = _styles(name)
            If Not style.BackColor.IsEmpty Then
                e.CellStyle.BackColor = style.BackColor
                e.CellStyle.SelectionBackColor = style.BackColor
            End If
            If Not style.ForeColor.IsEmpty Then
                e.CellStyle.ForeColor = style.ForeColor
                e.CellStyle.SelectionForeColor = style.ForeColor
            End If
        End Sub

        ''' <summary>The empty area's colour (a transparent one shows the parent's) and the colour of the grid lines.</summary>
        Private Sub ApplyAreaStyles()
            Dim area = If(_styles.ContainsKey("EmptyArea"), _styles("EmptyArea"), _dataTable.SysStyles("EmptyArea"))
            Dim color = area.BackColor
            If Not color.IsEmpty AndAlso color.A < 255 Then color = If(_grid.Parent Is Nothing, SystemColors.Control, _grid.Parent.BackColor)
            If Not color.IsEmpty AndAlso color.A = 255 AndAlso _grid.BackgroundColor <> color Then _grid.BackgroundColor = color
            Dim border = _dataTable.SysStyles("Normal").BorderColor
            If Not border.IsEmpty AndAlso _grid.GridColor <> border Then _grid.GridColor = border
        End Sub
    End Class
End Namespace

Namespace Foxtable.WinForm

    Partial Public Class Control
        ''' <summary>Shows again the inputs of open forms bound to a column (after its format changed).</summary>
        Friend Shared Sub RefreshBound(column As System.Data.DataColumn)
            For Each f In Host.Forms.Where(Function(x) x.Opened)
                For Each c In f.Controls.Where(Function(x) x.BoundColumn Is column)
                    c.RefreshFromRow()
                Next
            Next
        End Sub
    End Class

    Partial Public Class Form
        Private Shared Function ThemeColor(themeName As String) As Color
            Select Case themeName
                Case "Office2010Blue" : Return Color.FromArgb(213, 228, 242)
                Case "Office2010Silver" : Return Color.FromArgb(233, 236, 240)
                Case "Office2010Black" : Return Color.FromArgb(200, 200, 200)
                Case "Office2013Green", "VS2013Green" : Return Color.FromArgb(226, 239, 218)
                Case "VS2013Red" : Return Color.FromArgb(248, 228, 226)
                Case Else : Return SystemColors.Control
            End Select
        End Function
    End Class

    ''' <summary>The record grid's control: the current row of a Table, one line (caption, value) per shown column.
    ''' A value typed here goes into the row unless the table or the column does not allow editing (checked as editing begins).</summary>
    Friend Class RecordView
        Inherits SWF.DataGridView
        Private ReadOnly _table As Table
        Private _filling As Boolean

        Sub New(table As Table)
            _table = table
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            RowHeadersVisible = False
            Columns.Add("列", "列")
            Columns.Add("值", "值")
            Columns(0).ReadOnly = True
            Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Dim refresh As EventHandler = Sub() If Not _filling Then Fill()
            Dim changed As System.ComponentModel.ListChangedEventHandler = Sub() If Not _filling Then Fill()
            AddHandler table.Source.CurrentChanged, refresh
            AddHandler table.Source.ListChanged, changed
            AddHandler Disposed, Sub()
                                     RemoveHandler table.Source.CurrentChanged, refresh
                                     RemoveHandler table.Source.ListChanged, changed
                                 End Sub
            AddHandler CellBeginEdit, Sub(s, e) e.Cancel = Not Editable(CStr(Rows(e.RowIndex).Tag))
            AddHandler CellValueChanged, Sub(s, e) If Not _filling AndAlso e.RowIndex >= 0 Then WriteBack(Rows(e.RowIndex))
            Fill()
        End Sub

        Private Sub Fill()
            _filling = True
            Try
                Rows.Clear()
                Dim r = _table.Current
                For Each colName In _table.VisibleColumns
                    Dim c = _table.DataTable.Base.Columns(colName)
                    Dim v = If(r Is Nothing, Nothing, r(colName))
                    Dim fmt = CStr(c.ExtendedProperties("Format"))
                    Dim text = If(v Is Nothing, "", If(fmt <> "" AndAlso TypeOf v Is IFormattable, DirectCast(v, IFormattable).ToString(fmt, Nothing), CStr(v)))
                    Dim line = Rows(Rows.Add(c.Caption, text))
                    line.Tag = colName
                Next
            Finally
                _filling = False
            End Try
        End Sub

        ''' <summary>Whether a column of the current row may be edited here now.</summary>
        Private Function Editable(colName As String) As Boolean
            Return _table.Current IsNot Nothing AndAlso _table.AllowEdit AndAlso New Col(_table, colName).AllowEdit
        End Function

        Private Sub WriteBack(line As DataGridViewRow)
            Dim r = _table.Current
            Dim name = CStr(line.Tag)
            If Not Editable(name) Then Return
            Dim type = _table.DataTable.Base.Columns(name).DataType
            Dim text = CStr(If(line.Cells(1).Value, ""))
            _filling = True
            Try
                r(name) = If(text = "", Nothing, If(type Is GetType(Date), Date.Parse(text), System.Convert.ChangeType(text, type)))
            Catch ex As FormatException
            Finally
                _filling = False
            End Try
        End Sub
    End Class
End Namespace
