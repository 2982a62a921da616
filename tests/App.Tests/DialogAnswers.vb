Imports System.Windows.Forms

''' <summary>Answers the program's dialogs as a user would, from a timer that runs inside the dialog's own loop.</summary>
Public Module DialogAnswers
    ''' <summary>Answers the next dialogs in turn: each answer names the button to press, and for a file
    ''' dialog the file name typed first ("Open|/path/file.xls").</summary>
    Public Sub Answer(ParamArray answers As String())
        Dim queue As New Queue(Of String)(answers)
        Dim answered As New List(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               If queue.Count = 0 Then t.Stop() : Return
                               Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso Not answered.Contains(x))
                               If f Is Nothing Then Return
                               answered.Add(f)
                               Dim parts = queue.Dequeue().Split(New Char() {"|"c}, 2)
                               If parts.Length = 2 Then AllControls(f).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso DirectCast(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = parts(1)
                               DirectCast(AllControls(f).First(Function(c) TypeOf c Is Button AndAlso c.Text = parts(0)), Button).PerformClick()
                           End Sub
        t.Start()
    End Sub

    Private Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(AllControls(k)))
    End Function
End Module
