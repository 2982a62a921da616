' Stand-in for the host's subtotals of a table: total rows (Sum/Count/Average/Max/Min of a column) computed from
' the table's rows for each SubtotalGroup, shown in its grid (above or below the rows they total) and printed with it.
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Class Table
        ''' <summary>While subtotals are on: the rows the grid shows, the table's rows with the total rows among them.</summary>
        Private _totals As System.Data.DataTable
        ''' <summary>The total rows of _totals and the level (index in SubtotalGroups) of each.</summary>
        Private ReadOnly _totalLevels As New Dictionary(Of System.Data.DataRow, Integer)
        Private _totalsHooked As Boolean

        ''' <summary>Adds a total row for each group of SubtotalGroups (GroupOn a column: each run of equal values;
        ''' "*": all rows), below its rows or, with GroupAboveData, above them. No groups: the plain rows again.
        ''' The totals are computed anew whenever the rows change.</summary>
        Public Sub Subtotal(clearFirst As Boolean)
            RemoveHandler View.ListChanged, AddressOf OnRowsChanged
            _totals = Nothing
            _totalLevels.Clear()
            If SubtotalGroups.Count = 0 Then
                If _grid IsNot Nothing Then _grid.DataSource = Source
                Return
            End If
            AddHandler View.ListChanged, AddressOf OnRowsChanged
            BuildTotals()
        End Sub

        Private Sub OnRowsChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
            If _totals IsNot Nothing Then BuildTotals()
        End Sub

        Private Sub BuildTotals()
            Dim t As New System.Data.DataTable(Name)
            For Each c As System.Data.DataColumn In _dataTable.Base.Columns
                t.Columns.Add(c.ColumnName, GetType(Object)).Caption = c.Caption
            Next
            _totalLevels.Clear()
            AddGroups(Enumerable.Range(0, View.Count).Select(Function(i) View(i).Row).ToList(), 0, t)
            _totals = t
            If _grid Is Nothing OrElse _grid.IsDisposed Then Return
            If Not _totalsHooked Then
                _totalsHooked = True
                AddHandler _grid.DataBindingComplete, Sub() MarkTotalRows()
                AddHandler _grid.RowPostPaint, AddressOf SpillCaption
            End If
            _grid.DataSource = t
        End Sub

        Private Sub AddGroups(rows As List(Of System.Data.DataRow), level As Integer, t As System.Data.DataTable)
            If level = SubtotalGroups.Count Then
                For Each r In rows
                    t.Rows.Add(r.ItemArray)
                Next
                Return
            End If
            Dim g = SubtotalGroups(level)
            Dim i = 0
            While i < rows.Count
                Dim key = GroupKey(rows(i), g)
                Dim run = rows.Skip(i).TakeWhile(Function(r) Equals(GroupKey(r, g), key)).ToList()
                i += run.Count
                If GroupAboveData Then AddTotal(run, g, key, level, t)
                AddGroups(run, level + 1, t)
                If Not GroupAboveData Then AddTotal(run, g, key, level, t)
            End While
        End Sub

        Private Shared Function GroupKey(r As System.Data.DataRow, g As SubtotalGroup) As Object
            Return If(g.GroupOn = "*", "", r(g.GroupOn))
        End Function

        ''' <summary>A total row: the aggregate in TotalOn, the group's value in GroupOn, the caption in the first other column.</summary>
        Private Sub AddTotal(rows As List(Of System.Data.DataRow), g As SubtotalGroup, key As Object, level As Integer, t As System.Data.DataTable)
            Dim values = rows.Select(Function(r) r(g.TotalOn)).Where(Function(v) Not IsDBNull(v)).ToList()
            Dim total = t.NewRow()
            Select Case g.Aggregate
                Case AggregateEnum.Sum : total(g.TotalOn) = values.Sum(Function(v) CDec(v))
                Case AggregateEnum.Count : total(g.TotalOn) = values.Count
                Case AggregateEnum.Average : If values.Count > 0 Then total(g.TotalOn) = values.Average(Function(v) CDec(v))
                Case AggregateEnum.Max : If values.Count > 0 Then total(g.TotalOn) = values.Max()
                Case AggregateEnum.Min : If values.Count > 0 Then total(g.TotalOn) = values.Min()
            End Select
            If g.GroupOn <> "*" Then total(g.GroupOn) = key
            Dim captionCol = VisibleColumns.FirstOrDefault(Function(c) c <> g.TotalOn AndAlso c <> g.GroupOn)
            If captionCol IsNot Nothing Then total(captionCol) = g.Caption
            t.Rows.Add(total)
            _totalLevels(total) = level
        End Sub

        Private Function TotalLevel(gridRow As Integer, ByRef level As Integer) As Boolean
            Dim v = TryCast(_grid.Rows(gridRow).DataBoundItem, System.Data.DataRowView)
            Return _totals IsNot Nothing AndAlso v IsNot Nothing AndAlso _totalLevels.TryGetValue(v.Row, level)
        End Function

        ''' <summary>Total rows stand out; with TreeVisible the row headers show each total row's group level.</summary>
        Private Sub MarkTotalRows()
            _grid.RowHeadersVisible = _totals Is Nothing OrElse TreeVisible
            If _totals Is Nothing Then Return
            Dim level As Integer
            For i = 0 To _grid.Rows.Count - 1
                If Not TotalLevel(i, level) Then Continue For
                _grid.Rows(i).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                If TreeVisible Then _grid.Rows(i).HeaderCell.Value = CStr(level + 1)
            Next
        End Sub

        ''' <summary>With SpillNode a total row's caption is drawn on over the empty cells to its right.</summary>
        Private Sub SpillCaption(sender As Object, e As DataGridViewRowPostPaintEventArgs)
            Dim level As Integer
            If Not SpillNode OrElse Not TotalLevel(e.RowIndex, level) Then Return
            Dim row = DirectCast(_grid.Rows(e.RowIndex).DataBoundItem, System.Data.DataRowView)
            Dim cols = _grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
            Dim first = cols.FindIndex(Function(c) TypeOf row(c.DataPropertyName) Is String)
            If first < 0 Then Return
            Dim bounds = Drawing.Rectangle.Empty
            For Each c In cols.Skip(first).TakeWhile(Function(x) x Is cols(first) OrElse IsDBNull(row(x.DataPropertyName)))
                ' A cell scrolled out of sight has an empty rectangle at the grid's right edge: it spans nothing.
                Dim cell = _grid.GetCellDisplayRectangle(c.Index, e.RowIndex, False)
                If cell.Width > 0 Then bounds = If(bounds.IsEmpty, cell, Drawing.Rectangle.Union(bounds, cell))
            Next
            If bounds.IsEmpty Then Return
            Using back As New Drawing.SolidBrush(System.Drawing.Color.LightYellow)
                e.Graphics.FillRectangle(back, Drawing.Rectangle.Inflate(bounds, -1, -1))
            End Using
            TextRenderer.DrawText(e.Graphics, CStr(row(cols(first).DataPropertyName)), _grid.Font, bounds, _grid.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
        End Sub

        ''' <summary>The rows as the grid shows them (with the total rows while subtotals are on).</summary>
        Friend ReadOnly Property ShownRows As List(Of System.Data.DataRow)
            Get
                If _totals IsNot Nothing Then Return _totals.Rows.Cast(Of System.Data.DataRow).ToList()
                Return Enumerable.Range(0, View.Count).Select(Function(i) View(i).Row).ToList()
            End Get
        End Property
    End Class
End Namespace
