' Stand-in for the host's event-argument classes, handed to the project's event handlers.
Namespace Foxtable

    Partial Public Class ControlEventArgs
        Inherits EventArgs
        Public ReadOnly Property Form As WinForm.Form
        Public ReadOnly Property Sender As Object
        Sub New(form As WinForm.Form, sender As Object)
            Me.Form = form
            Me.Sender = sender
        End Sub
    End Class

    Partial Public Class ControlKeyEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property KeyCode As System.Windows.Forms.Keys
        Sub New(form As WinForm.Form, sender As Object, keyCode As System.Windows.Forms.Keys)
            MyBase.New(form, sender)
            Me.KeyCode = keyCode
        End Sub
    End Class

    Partial Public Class ControlMouseEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property Button As System.Windows.Forms.MouseButtons
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Sub New(form As WinForm.Form, sender As Object, e As System.Windows.Forms.MouseEventArgs)
            MyBase.New(form, sender)
            Button = e.Button
            X = e.X
            Y = e.Y
        End Sub
    End Class

    Partial Public Class FormEventArgs
        Inherits EventArgs
        Public ReadOnly Property Form As WinForm.Form
        Sub New(form As WinForm.Form)
            Me.Form = form
        End Sub
    End Class

    Partial Public Class ListViewRowEventArgs
        Inherits FormEventArgs
        Sub New(form As WinForm.Form)
            MyBase.New(form)
        End Sub
    End Class

    Partial Public Class TreeViewEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property Node As WinForm.TreeNode
        Sub New(form As WinForm.Form, sender As Object, node As WinForm.TreeNode)
            MyBase.New(form, sender)
            Me.Node = node
        End Sub
    End Class

    Partial Public Class BeforeLoadInnerTableEventArgs
        Inherits EventArgs
        Public ReadOnly Property DataTableName As String
        Public Property Cancel As Boolean
        Sub New(name As String)
            DataTableName = name
        End Sub
    End Class

    Partial Public Class BeforeLoadOuterTableEventArgs
        Inherits BeforeLoadInnerTableEventArgs
        Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Partial Public Class BeforeShowContextMenuEventArgs
        Inherits EventArgs
        Public Property Cancel As Boolean
    End Class

    Partial Public Class TableEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Sub New(table As Table)
            Me.Table = table
        End Sub
    End Class

    Partial Public Class RowColEventArgs
        Inherits TableEventArgs
        Public Property Cancel As Boolean
        Sub New(table As Table)
            MyBase.New(table)
        End Sub
    End Class

    Partial Public Class CellClickEventArgs
        Inherits TableEventArgs
        ''' <summary>
        ''' Only the table is carried in this stub, so handlers get no clicked row or column from
        ''' these arguments, whereas the host's cell-click arguments also give the row and column.
        ''' </summary>
        Sub New(table As Table)
            MyBase.New(table)
        End Sub
    End Class

    Partial Public Class DataColEventArgs
        Inherits EventArgs
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property DataRow As DataRow
        Public ReadOnly Property DataColName As String
        Sub New(table As DataTable, row As DataRow, col As String)
            DataTable = table
            DataRow = row
            DataColName = col
        End Sub
    End Class

    ''' <summary>Key arguments of a grid or editor; SuppressKeyPress goes back to the control.</summary>
    Partial Public Class KeyEventArgs
        Inherits System.Windows.Forms.KeyEventArgs
        Public ReadOnly Property Table As Table
        Sub New(e As System.Windows.Forms.KeyEventArgs, Optional table As Table = Nothing)
            MyBase.New(e.KeyData)
            Me.Table = table
        End Sub
    End Class
End Namespace
