' Stand-in for the host's table control bound to a table of the project itself (form definition attribute
' main="True"): the window shows that table's rows and moves its current row, as the main window's grid does.
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Class Table
        ''' <summary>A further grid over this table's rows; choosing a row in it makes that row the table's current row.</summary>
        Friend Function SharedGrid() As C1.Win.C1FlexGrid.C1FlexGrid
            Dim g As New C1.Win.C1FlexGrid.C1FlexGrid With {.AutoGenerateColumns = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                .ReadOnly = Not AllowEdit, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .DataSource = Source}
            AddHandler g.DataBindingComplete, Sub()
                                                  For Each c As DataGridViewColumn In g.Columns
                                                      c.HeaderText = DataTable.Base.Columns(c.DataPropertyName).Caption
                                                      c.Visible = Not c.DataPropertyName.StartsWith("_")
                                                  Next
                                              End Sub
            Return g
        End Function
    End Class
End Namespace

Namespace Foxtable.WinForm

    Partial Public Class TableControl
        Sub New(form As Form, name As String, table As Table, grid As System.Windows.Forms.Control)
            MyBase.New(form, name, grid)
            Me.Table = table
        End Sub
    End Class
End Namespace
