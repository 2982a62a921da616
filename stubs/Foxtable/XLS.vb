' Stand-in for the host's Excel workbook reader (Foxtable.XLS).
Namespace Foxtable.XLS
    Partial Public Class Book
        Public ReadOnly Property Sheets As New List(Of Sheet)
        Sub New(path As String)
            Throw New NotSupportedException("XLS.Book")
        End Sub
    End Class

    Partial Public Class Sheet
        Public Property Name As String
        Public ReadOnly Property Cols As New List(Of Object)
        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
