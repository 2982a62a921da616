' Stand-in for the host's table views: a Table is a grid view (with current row) over a DataTable.
Imports System.Data
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Class TableCollection
        Implements IEnumerable(Of Table)
        Private ReadOnly _list As New List(Of Table)

        Default Public ReadOnly Property Item(name As String) As Table
            Get
                Dim t = _list.Find(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then Throw New ArgumentException("没有名为[" & name & "]的表")
                Return t
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return _list.Exists(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Sub Add(t As Table)
            _list.RemoveAll(Function(x) x.Name.Equals(t.Name, StringComparison.OrdinalIgnoreCase))
            _list.Add(t)
            Host.OnTableAdded(t)
        End Sub

        Friend Sub Remove(dt As DataTable)
            For Each t In _list.Where(Function(x) x.DataTable Is dt).ToList()
                _list.Remove(t)
                Host.OnTableRemoved(t)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Table) Implements IEnumerable(Of Table).GetEnumerator
            Return OpenTables().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class Table
        Public ReadOnly Property Name As String
        Private _dataTable As DataTable
        Friend ReadOnly Source As New BindingSource()
        Private _grid As C1.Win.C1FlexGrid.C1FlexGrid
        Private ReadOnly _styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _comboLists As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property PrintInfo As New PrintInfo()
        Public ReadOnly Property SubtotalGroups As New SubtotalGroups()
        Public Property GroupAboveData As Boolean
        Public Property TreeVisible As Boolean
        Public Property SpillNode As Boolean
        Public Property AllowResizeRow As Boolean = True

        Sub New(name As String, dataTable As DataTable)
            Me.Name = name
            Bind(dataTable)
            AddHandler Source.CurrentChanged, Sub() Host.RaiseTableEvent(_dataTable.Name, "CurrentChanged", New TableEventArgs(Me))
        End Sub

        Private Sub Bind(dataTable As DataTable)
            _dataTable = dataTable
            Source.DataSource = New DataView(dataTable.Base)
        End Sub

        Public ReadOnly Property DataTable As DataTable
            Get
                Return _dataTable
            End Get
        End Property

        Friend ReadOnly Property View As DataView
            Get
                Return DirectCast(Source.DataSource, DataView)
            End Get
        End Property

        ''' <summary>Replaces the table's data with a table built in memory (DataTableBuilder).</summary>
        Public WriteOnly Property DataSource As DataTable
            Set(value As DataTable)
                Bind(value)
                ' Mono's grid makes no columns for the new list of the same BindingSource: bind it anew.
                If _grid IsNot Nothing Then _grid.DataSource = Nothing : _grid.DataSource = Source
            End Set
        End Property

        Public ReadOnly Property Grid As C1.Win.C1FlexGrid.C1FlexGrid
            Get
                If _grid Is Nothing Then
                    _grid = New C1.Win.C1FlexGrid.C1FlexGrid With {.AutoGenerateColumns = True, .AllowUserToAddRows = False,
                        .AllowUserToDeleteRows = False, .ReadOnly = Not _allowEdit, .Dock = DockStyle.Fill, .DataSource = Source}
                    AddHandler _grid.DataBindingComplete, Sub() RefreshHeader()
                    AddHandler _grid.Enter, Sub() Host.LastTable = Me
                    AddHandler _grid.CellFormatting, AddressOf FormatCell
                    AddHandler _grid.Paint, Sub() ApplyAreaStyles()
                    AddHandler _grid.CellBeginEdit, Sub(s, a)
                                                        Dim e As New RowColEventArgs(Me)
                                                        Host.RaiseTableEvent(_dataTable.Name, "PrepareEdit", e)
                                                        a.Cancel = e.Cancel
                                                        ' Mono writes the cell straight into the row: a row that so leaves the view's filter goes while the
                                                        ' grid still edits, and the grid writes the value again into each row that moves up. The row's edit
                                                        ' stays open until the grid has left the cell.
                                                        If Not a.Cancel Then TryCast(_grid.Rows(a.RowIndex).DataBoundItem, DataRowView)?.BeginEdit()
                                                    End Sub
                    AddHandler _grid.CellEndEdit, Sub(s, a) TryCast(_grid.Rows(a.RowIndex).DataBoundItem, DataRowView)?.EndEdit()
                    AddHandler _grid.MouseDown, Sub(s, a) KeepClickedRow(_grid.HitTest(a.X, a.Y))
                    AddHandler _grid.EditingControlShowing, Sub(s, a) If TypeOf a.Control Is ComboBox Then WinForm.ComboBox.FitRows(DirectCast(a.Control, ComboBox))
                    AddHandler _grid.CellClick, Sub() Host.RaiseTableEvent(_dataTable.Name, "Click", New CellClickEventArgs(Me))
                    AddHandler _grid.CellDoubleClick, Sub() Host.RaiseTableEvent(_dataTable.Name, "DoubleClick", New CellClickEventArgs(Me))
                    AddHandler _grid.KeyUp, Sub(s, a) Host.RaiseTableEvent(_dataTable.Name, "KeyUp", New KeyEventArgs(a, Me))
                    AddHandler _grid.MouseUp, Sub(s, a)
                                                  If a.Button = MouseButtons.Right Then Host.RaiseProjectEvent("BeforeShowContextMenu", New BeforeShowContextMenuEventArgs())
                                              End Sub
                End If
                Return _grid
            End Get
        End Property

        ''' <summary>A row whose edit ends on a click may so leave the view, and Mono's grid then shows another row as current
        ''' than the one clicked: once the click is done, the row clicked is current.</summary>
        Private Sub KeepClickedRow(hit As DataGridView.HitTestInfo)
            If hit.RowIndex < 0 OrElse hit.ColumnIndex < 0 OrElse Not _grid.IsCurrentCellInEditMode Then Return
            Dim edited = TryCast(_grid.Rows(_grid.CurrentCellAddress.Y).DataBoundItem, DataRowView)?.Row
            Dim clicked = TryCast(_grid.Rows(hit.RowIndex).DataBoundItem, DataRowView)?.Row
            _grid.BeginInvoke(Sub()
                                  Dim i = If(clicked Is Nothing, -1, RowIndex(clicked))
                                  If i < 0 OrElse edited Is Nothing OrElse RowIndex(edited) >= 0 Then Return
                                  _grid.CurrentCell = Nothing
                                  _grid.CurrentCell = _grid.Rows(i).Cells(hit.ColumnIndex)
                              End Sub)
        End Sub

        ''' <summary>Re-applies captions, formats and column widths to the grid.</summary>
        Friend Sub RefreshHeader()
            If _grid Is Nothing Then Return
            For Each c As DataGridViewColumn In _grid.Columns
                Dim dc = _dataTable.Base.Columns(c.DataPropertyName)
                If dc Is Nothing Then Continue For
                c.HeaderText = dc.Caption
                c.DefaultCellStyle.Format = CStr(dc.ExtendedProperties("Format"))
                If dc.ColumnName.StartsWith("_") Then c.Visible = False
            Next
            If _visibleSpec IsNot Nothing Then ApplyVisibleWidth()
            ApplyExtendLastCol()
        End Sub

        Private _allowEdit As Boolean = True
        Public Property AllowEdit As Boolean
            Get
                Return _allowEdit
            End Get
            Set(value As Boolean)
                _allowEdit = value
                If _grid IsNot Nothing Then _grid.ReadOnly = Not value
            End Set
        End Property

        Public Property Position As Integer
            Get
                Return Source.Position
            End Get
            Set(value As Integer)
                Source.Position = value
                If _grid IsNot Nothing AndAlso value >= 0 AndAlso value < _grid.Rows.Count Then
                    Dim col = _grid.Columns.Cast(Of DataGridViewColumn).FirstOrDefault(Function(c) c.Visible)
                    If col IsNot Nothing Then _grid.CurrentCell = _grid.Rows(value).Cells(col.Index)
                End If
            End Set
        End Property

        Public ReadOnly Property Current As Row
            Get
                Dim v = TryCast(Source.Current, DataRowView)
                If v Is Nothing Then Return Nothing
                Return New Row(Me, _dataTable.Wrap(v.Row))
            End Get
        End Property

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property

        Public ReadOnly Property Cols As Cols
            Get
                Return New Cols(Me)
            End Get
        End Property

        Friend Function ComboList(col As String) As String
            Return If(_comboLists.ContainsKey(col), _comboLists(col), Nothing)
        End Function

        Friend Sub SetComboList(col As String, list As String)
            _comboLists(col) = list
            If _grid Is Nothing Then Return
            Dim c = _grid.Columns(col)
            If c Is Nothing Then Return
            Dim combo As New DataGridViewComboBoxColumn With {.Name = c.Name, .DataPropertyName = c.DataPropertyName, .HeaderText = c.HeaderText,
                .DisplayIndex = c.DisplayIndex, .Width = c.Width, .FlatStyle = FlatStyle.Flat}
            combo.Items.AddRange(list.Split("|"c).Where(Function(x) x <> "").Distinct().ToArray())
            Dim i = c.Index
            _grid.Columns.RemoveAt(i)
            _grid.Columns.Insert(i, combo)
            ApplyExtendLastCol()
        End Sub

        ''' <summary>Adds a row, makes it current and returns it.</summary>
        Public Function AddNew() As Row
            Dim r = _dataTable.Base.NewRow()
            _dataTable.Base.Rows.Add(r)
            Dim i = RowIndex(r)
            If i >= 0 Then Position = i
            Return New Row(Me, _dataTable.Wrap(r))
        End Function

        Friend Function RowIndex(r As System.Data.DataRow) As Integer
            For i = 0 To View.Count - 1
                If View(i).Row Is r Then Return i
            Next
            Return -1
        End Function

        Public Function FindRow(row As DataRow) As Integer
            Return RowIndex(row.Base)
        End Function

        Public Sub StopRedraw()
            ' SuspendLayout only defers layout, so in this stub the grid still repaints between
            ' StopRedraw and ResumeRedraw, unlike the host, whose StopRedraw holds off redrawing
            ' the table until ResumeRedraw is called.
            If _grid IsNot Nothing Then _grid.SuspendLayout()
        End Sub

        Public Sub ResumeRedraw()
            ' ResumeLayout only runs the layout that was deferred and forces no repaint, while the
            ' host's ResumeRedraw draws the table again.
            If _grid IsNot Nothing Then _grid.ResumeLayout()
        End Sub

        Private _visibleSpec As String()
        ''' <summary>"col1|w1|col2|w2": shows exactly these columns, in this order, with these widths.</summary>
        Public Sub SetColVisibleWidth(spec As String)
            _visibleSpec = spec.Split("|"c)
            ApplyVisibleWidth()
        End Sub

        Friend ReadOnly Property VisibleColumns As List(Of String)
            Get
                If _visibleSpec Is Nothing Then
                    Return _dataTable.Base.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).Where(Function(n) Not n.StartsWith("_")).ToList()
                End If
                Return Enumerable.Range(0, _visibleSpec.Length \ 2).Select(Function(i) _visibleSpec(i * 2)).ToList()
            End Get
        End Property

        Private Sub ApplyVisibleWidth()
            If _grid Is Nothing OrElse _visibleSpec Is Nothing Then Return
            For Each c As DataGridViewColumn In _grid.Columns
                c.Visible = False
            Next
            Dim shown As New List(Of DataGridViewColumn)
            For i = 0 To _visibleSpec.Length - 2 Step 2
                Dim c = _grid.Columns(_visibleSpec(i))
                If c Is Nothing Then Continue For
                c.Visible = True
                c.Width = CInt(Val(_visibleSpec(i + 1)))
                shown.Add(c)
            Next
            ' Mono renumbers the columns by DisplayIndex after each change, equal ones in no set order: so each column
            ' in turn goes past the last one, the shown ones first and in the given order.
            For Each c In shown.Concat(_grid.Columns.Cast(Of DataGridViewColumn)().Except(shown)).ToList()
                c.DisplayIndex = _grid.Columns.Count
            Next
        End Sub

        Private _extendLastCol As Boolean
        Public Property ExtendLastCol As Boolean
            Get
                Return _extendLastCol
            End Get
            Set(value As Boolean)
                _extendLastCol = value
                ApplyExtendLastCol()
            End Set
        End Property

        Private Sub ApplyExtendLastCol()
            If _grid Is Nothing Then Return
            ' Mono's GetLastColumn finds none.
            Dim last = _grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).LastOrDefault()
            ' Mono fills a column again only when its mode changes: a width set since is so replaced.
            For Each c As DataGridViewColumn In _grid.Columns
                c.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
            Next
            If _extendLastCol AndAlso last IsNot Nothing Then last.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End Sub

        Private _listMode As Boolean
        Public Property ListMode As Boolean
            Get
                Return _listMode
            End Get
            Set(value As Boolean)
                _listMode = value
                If _grid IsNot Nothing Then _grid.SelectionMode = If(value, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.RowHeaderSelect)
            End Set
        End Property

        Public Property Filter As String
            Get
                Return View.RowFilter
            End Get
            Set(value As String)
                View.RowFilter = value
            End Set
        End Property

        Default Public ReadOnly Property Item(styleName As String) As CellStyle
            Get
                If Not _styles.ContainsKey(styleName) Then _styles(styleName) = New CellStyle()
                Return _styles(styleName)
            End Get
        End Property

        Public Sub SetHeaderRowHeight(height As Integer)
            If Grid IsNot Nothing Then Grid.ColumnHeadersHeight = height
        End Sub

        Public Property DefaultRowHeight As Integer
            Get
                Return Grid.RowTemplate.Height
            End Get
            Set(value As Integer)
                Grid.RowTemplate.Height = value
            End Set
        End Property
    End Class

    Partial Public Class Rows
        Implements IEnumerable(Of Row)
        Private ReadOnly _table As Table
        Sub New(table As Table)
            _table = table
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _table.View.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Row
            Get
                Return New Row(_table, _table.DataTable.Wrap(_table.View(index).Row))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class Row
        Public ReadOnly Property Table As Table
        Public ReadOnly Property DataRow As DataRow
        Sub New(table As Table, row As DataRow)
            Me.Table = table
            DataRow = row
        End Sub

        Default Public Property Item(col As String) As Object
            Get
                Return DataRow(col)
            End Get
            Set(value As Object)
                DataRow(col) = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Table.RowIndex(DataRow.Base)
            End Get
        End Property

        Public Sub Delete()
            DataRow.Delete()
        End Sub

        Public Sub Save()
            DataRow.Save()
        End Sub

        ''' <summary>Adds a copy of this row (without its system columns) and makes it current.</summary>
        Public Function Clone() As Row
            Dim copy = Table.AddNew()
            For Each c As DataColumn In DataRow.Base.Table.Columns
                If Not c.ColumnName.StartsWith("_") Then copy.DataRow.Base(c) = DataRow.Base(c)
            Next
            Return copy
        End Function
    End Class

    Partial Public Class Cols
        Implements IEnumerable(Of Col)
        Private ReadOnly _table As Table
        Sub New(table As Table)
            _table = table
        End Sub
        Default Public ReadOnly Property Item(name As String) As Col
            Get
                If Not _table.DataTable.Base.Columns.Contains(name) Then Throw New ArgumentException("没有名为[" & name & "]的列")
                Return New Col(_table, name)
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Col
            Get
                Return New Col(_table, _table.ColumnNames(index))
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return _table.ColumnNames.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of Col) Implements IEnumerable(Of Col).GetEnumerator
            Return _table.ColumnNames.Select(Function(n) New Col(_table, n)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class Col
        Private ReadOnly _table As Table
        Public ReadOnly Property Name As String
        Sub New(table As Table, name As String)
            _table = table
            Me.Name = name
        End Sub

        Private ReadOnly Property Column As DataColumn
            Get
                Return _table.DataTable.Base.Columns(Name)
            End Get
        End Property

        Private ReadOnly Property GridColumn As DataGridViewColumn
            Get
                Return _table.Grid.Columns(Name)
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return Column.Caption
            End Get
        End Property

        Public Property ComboList As String
            Get
                Return _table.ComboList(Name)
            End Get
            Set(value As String)
                _table.SetComboList(Name, value)
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return If(GridColumn Is Nothing, 0, GridColumn.Width)
            End Get
            Set(value As Integer)
                If GridColumn IsNot Nothing Then GridColumn.Width = value
            End Set
        End Property

        ''' <summary>Whether the column may be edited interactively (in the grid and through bound inputs).</summary>
        Public Property AllowEdit As Boolean
            Get
                Return Not CBool(If(Column.ExtendedProperties("Locked"), False))
            End Get
            Set(value As Boolean)
                Column.ExtendedProperties("Locked") = Not value
                If GridColumn IsNot Nothing Then GridColumn.ReadOnly = Not value
            End Set
        End Property

        Public Property ImageMap As ImageMap
            Get
                Return _table.ImageMap(Name)
            End Get
            Set(value As ImageMap)
                _table.SetImageMap(Name, value)
            End Set
        End Property

        Public Function IsNumeric() As Boolean
            Dim t = Column.DataType
            Return t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal)
        End Function

        Public Function IsDate() As Boolean
            Return Column.DataType Is GetType(Date)
        End Function

        Public Function IsString() As Boolean
            Return Column.DataType Is GetType(String)
        End Function

        Public Function IsBoolean() As Boolean
            Return Column.DataType Is GetType(Boolean)
        End Function
    End Class

    ''' <summary>Maps cell values to images of the project's image folder.</summary>
    Partial Public Class ImageMap
        Friend ReadOnly Map As New Dictionary(Of String, String)
        Public Sub Add(value As String, imageFile As String)
            Map(value) = imageFile
        End Sub
    End Class

    Partial Public Class PrintInfo
        Public Property Title As String = ""
        Public Property SubTitle As String = ""
        Public Property PageFooter As String = ""
        Public Property PageFooterLine As Boolean
        Public Property LandScape As Boolean
        Public Property FitIntoPage As Boolean
        Public Property PaperKind As System.Drawing.Printing.PaperKind = System.Drawing.Printing.PaperKind.A4
    End Class

    Public Enum AggregateEnum
        Sum
        Count
        Average
        Max
        Min
    End Enum

    Partial Public Class SubtotalGroup
        Public Property Aggregate As AggregateEnum
        Public Property GroupOn As String = ""
        Public Property TotalOn As String = ""
        Public Property Caption As String = ""
    End Class

    Partial Public Class SubtotalGroups
        Inherits List(Of SubtotalGroup)
    End Class

    Partial Public Class SaveExcelFlags
        Public Property RowNumber As Boolean
        Public Property CellStyle As Boolean
        Public Property VisibleOnly As Boolean
    End Class

    Public Enum ControlTypeEnum
        Panel
        Button
        TextBox
        Label
    End Enum
End Namespace

Namespace Foxtable.Printing
    Public Enum PaperKind
        A4 = 9
    End Enum
End Namespace
