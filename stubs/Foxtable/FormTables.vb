' Stand-in for the host's table controls of forms that show more than a view of their own: main="True" shows the
' project's table itself (its grid moves into the form and back to the main window when the form closes);
' copy="True" shows a data table of its own, named "<Form>_<Control>", that loads rows of the source table by its
' own LoadFilter (attribute loadfilter, the first filter). Also keeps the table whose grid had the focus last.
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Partial Public Class Host
        ''' <summary>The table whose grid had the focus last.</summary>
        Friend Shared LastTable As Table
    End Class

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
    End Class
End Namespace
