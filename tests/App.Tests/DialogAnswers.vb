Imports System.Windows.Forms

''' <summary>Answers the program's dialogs as a user would, from a timer that runs inside the dialog's own loop.</summary>
Public Module DialogAnswers
    ''' <summary>Answers the next dialogs in turn: each answer names the button to press, and for a file
    ''' dialog the file name typed first ("Open|/path/file.xls").</summary>
    Public Sub Answer(ParamArray answers As String())
        Answer(New Queue(Of String)(answers), New List(Of Form))
    End Sub

    ''' <summary>Waits for the next modal form not yet answered and answers it; the rest are answered by a new timer,
    ''' so a dialog that the pressed button opens at once (inside this tick) is answered too.</summary>
    Private Sub Answer(queue As Queue(Of String), answered As List(Of Form))
        If queue.Count = 0 Then Return
        Dim t As New Timer With {.Interval = 100}
        Dim parts = queue.Peek().Split(New Char() {"|"c}, 2)
        Dim button = Function(f As Form) AllControls(f).OfType(Of Button).FirstOrDefault(Function(c) c.Text = parts(0))
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso Not answered.Contains(x) AndAlso button(x) IsNot Nothing)
                               If f Is Nothing Then Return
                               t.Stop()
                               answered.Add(f)
                               queue.Dequeue()
                               If parts.Length = 2 Then AllControls(f).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso DirectCast(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = parts(1)
                               Answer(queue, answered)
                               button(f).PerformClick()
                           End Sub
        t.Start()
    End Sub

    Public Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(AllControls(k)))
    End Function
End Module
