' Stand-in for the host's image columns: a grid column given an ImageMap shows in each cell the image
' (from the project's Images folder) that the cell's value maps to.
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Class Table
        Private ReadOnly _imageMaps As New Dictionary(Of String, ImageMap)(StringComparer.OrdinalIgnoreCase)

        Friend Function ImageMap(col As String) As ImageMap
            Return If(_imageMaps.ContainsKey(col), _imageMaps(col), Nothing)
        End Function

        Friend Sub SetImageMap(col As String, map As ImageMap)
            If _imageMaps.Count = 0 Then AddHandler Grid.CellFormatting, AddressOf FormatImageCell
            _imageMaps(col) = map
            Dim c = Grid.Columns(col)
            If c Is Nothing OrElse TypeOf c Is DataGridViewImageColumn Then Return
            Dim image As New DataGridViewImageColumn With {.Name = c.Name, .DataPropertyName = c.DataPropertyName, .HeaderText = c.HeaderText,
                .DisplayIndex = c.DisplayIndex, .Width = c.Width, .ValueType = GetType(String)}
            Dim i = c.Index
            Grid.Columns.RemoveAt(i)
            Grid.Columns.Insert(i, image)
        End Sub

        Private Sub FormatImageCell(sender As Object, e As DataGridViewCellFormattingEventArgs)
            Dim map = ImageMap(Grid.Columns(e.ColumnIndex).DataPropertyName)
            If map Is Nothing Then Return
            Dim file As String = Nothing
            If e.Value IsNot Nothing AndAlso map.Map.TryGetValue(CStr(e.Value), file) Then
                e.Value = map.Image(file)
            Else
                e.Value = Nothing
            End If
            e.FormattingApplied = True
        End Sub
    End Class

    Partial Public Class ImageMap
        Private ReadOnly _images As New Dictionary(Of String, System.Drawing.Image)
        Friend Function Image(file As String) As System.Drawing.Image
            If Not _images.ContainsKey(file) Then _images(file) = OO_00oOO.GetImage(file)
            Return _images(file)
        End Function
    End Class
End Namespace
