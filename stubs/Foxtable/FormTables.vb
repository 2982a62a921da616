' Stand-in for the host's form tables and the links between tables and the user's focus: main="True" shows the
' project's table itself (its grid moves into the form and back to the main window when the form closes);
' copy="True" shows a data table of its own, named "<Form>_<Control>", that loads rows of the source table by its
' own LoadFilter (attribute loadfilter); the open tables that Tables enumerates, the table the user last worked
' in (CurrentTable), and a form's tree built from a column of a table, whose selected node filters the form's
' table controls (form definition: <TreeView table column sort root tables>).
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Partial Public Class DataTable
        ''' <summary>The stored table a copy loads from and saves to (Nothing: the table of this name).</summary>
        Friend SourceName As String
    End Class

    Partial Public Class DataTableCollection
        Friend Sub AddCopy(t As DataTable)
            _loaded.Add(t)
        End Sub
    End Class

    Partial Public Class TableCollection
        ''' <summary>Adds a form's table without a tab of the main window.</summary>
        Friend Sub AddFormTable(t As Table)
            _list.RemoveAll(Function(x) x.Name.Equals(t.Name, StringComparison.OrdinalIgnoreCase))
            _list.Add(t)
        End Sub

        ''' <summary>Every table, form tables ("窗口_控件") included.</summary>
        Friend ReadOnly Property All As List(Of Table)
            Get
                Return _list.ToList()
            End Get
        End Property

        ''' <summary>The open tables: each loaded data table's own table (form tables and their copies are views, not open tables).</summary>
        Private Function OpenTables() As List(Of Table)
            Return _list.Where(Function(t) t.DataTable.SourceName Is Nothing AndAlso Host.DataTables.Contains(t.Name) AndAlso Host.DataTables(t.Name) Is t.DataTable).ToList()
        End Function
    End Class

    Partial Public Class MainWindow
        ''' <summary>Puts a table's grid back on its tab.</summary>
        Friend Sub ReturnGrid(t As Table)
            If Not _tabs.TabPages.ContainsKey(t.Name) Then Return
            t.Grid.Dock = SWF.DockStyle.Fill
            _tabs.TabPages(t.Name).Controls.Add(t.Grid)
        End Sub
    End Class

    Partial Public Class ProjectDef
        Private Shared Function FormTable(form As WinForm.Form, x As XElement) As WinForm.Control
            Dim source = x.@table
            If x.@main = "True" Then
                If Not Host.DataTables.Contains(source) Then Host.DataTables.Load(source)
                Dim main = Host.Tables(source)
                If x.Name.LocalName = "RecordGrid" Then Return New WinForm.RecordGrid(form, x.@name, main)
                AddHandler form.BaseForm.FormClosed, Sub() Host.MainForm.ReturnGrid(main)
                Return New WinForm.TableControl(form, x.@name, main)
            End If
            Dim name = form.Name & "_" & x.@name
            If Not Host.DataTables.Contains(name) Then
                Dim dt As New DataTable(name, Host.Project.TableDef(source).Connection) With {.SourceName = source, .LoadFilter = If(x.@loadfilter, "")}
                dt.Load()
                Host.DataTables.AddCopy(dt)
            End If
            Dim t As New Table(name, Host.DataTables(name))
            Host.Tables.AddFormTable(t)
            Return New WinForm.TableControl(form, x.@name, t)
        End Function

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

    Partial Public Class Host
        ''' <summary>The table whose grid the user entered last.</summary>
        Friend Shared LastTable As Table

        Private Shared Function LastEnteredTable() As Table
            If LastTable Is Nothing OrElse LastTable.Grid.IsDisposed OrElse Not Tables.All.Contains(LastTable) Then Return Nothing
            Return LastTable
        End Function
    End Class
End Namespace
