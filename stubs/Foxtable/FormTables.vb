' Stand-in for the host's links between tables and the user's focus: the open tables that Tables enumerates,
' the table the user last worked in (CurrentTable), and a form's tree built from a column of a table, whose
' selected node filters the form's table controls (form definition: <TreeView table column sort root tables>).
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Partial Public Class TableCollection
        ''' <summary>Every table, form tables ("窗口_控件") included.</summary>
        Friend ReadOnly Property All As List(Of Table)
            Get
                Return _list.ToList()
            End Get
        End Property

        ''' <summary>The open tables: each loaded data table's own table (form tables are views, not open tables).</summary>
        Private Function OpenTables() As List(Of Table)
            Return _list.Where(Function(t) t.Name = t.DataTable.Name).ToList()
        End Function
    End Class

    Partial Public Class Host
        ''' <summary>The table whose grid the user entered last.</summary>
        Friend Shared LastTable As Table

        Private Shared Function LastEnteredTable() As Table
            If LastTable Is Nothing OrElse LastTable.Grid.IsDisposed OrElse Not Tables.All.Contains(LastTable) Then Return Nothing
            Return LastTable
        End Function
    End Class

    Partial Public Class ProjectDef
        ''' <summary>Fills a tree from a table: a root node, under it one node per value of the column (ordered by the sort
        ''' column, then as loaded); selecting a node filters the listed table controls to the rows of that value.</summary>
        Private Shared Sub BuildTree(form As WinForm.Form, tree As WinForm.TreeView, x As XElement)
            If Not Host.DataTables.Contains(x.@table) Then Host.DataTables.Load(x.@table)
            Dim col = x.@column
            Dim rows = Host.DataTables(x.@table).Base.Select().Where(Function(r) Not r.IsNull(col)).ToList()
            Dim order = Function(v As String) rows.Where(Function(r) CStr(r(col)) = v AndAlso x.@sort IsNot Nothing AndAlso Not r.IsNull(x.@sort)).
                                                  Select(Function(r) CInt(r(x.@sort))).DefaultIfEmpty(Integer.MaxValue).Min()
            Dim root = tree.Tree.Nodes.Add(If(x.@root, x.@table))
            For Each v In rows.Select(Function(r) CStr(r(col))).Distinct().OrderBy(order)
                root.Nodes.Add(v, v)
            Next
            root.Expand()
            If x.@tables Is Nothing Then Return
            AddHandler tree.Tree.AfterSelect,
                Sub(s, e)
                    For Each name In x.@tables.Split("|"c)
                        Dim t = DirectCast(form.Controls(name), WinForm.TableControl)
                        Dim baseFilter = t.Definition.@filter
                        Dim nodeFilter = If(e.Node.Level = 0, Nothing, "[" & col & "] = '" & e.Node.Text.Replace("'", "''") & "'")
                        t.Table.Filter = String.Join(" And ", {baseFilter, nodeFilter}.Where(Function(f) f IsNot Nothing).Select(Function(f) "(" & f & ")"))
                    Next
                End Sub
        End Sub
    End Class
End Namespace
