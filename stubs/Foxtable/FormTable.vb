' Stand-in for the host's form tables on a connection: a window's table control (Table element with
' connection="…") whose data table "<Form>_<Control>" reads the table or view of that name, is listed
' with the data tables, and shows on its window only.
Namespace Foxtable

    Partial Public Class DataTable
        Friend Property IsFormTable As Boolean
    End Class

    Partial Public Class DataTableCollection
        ''' <summary>Makes (again, each time its window is built) the data table of a form's table control.</summary>
        Friend Function AddFormTable(name As String, connectionName As String) As DataTable
            _loaded.RemoveAll(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            Dim t As New DataTable(name, connectionName) With {.IsFormTable = True}
            t.Load()
            _loaded.Add(t)
            Return t
        End Function
    End Class
End Namespace
