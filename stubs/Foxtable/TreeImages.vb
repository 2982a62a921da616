' Stand-in for the host's tree-node images: a node's image key names a file of the project's image folder,
' which the tree loads into its image list the first time a node uses it.
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    Partial Public Class TreeNodes
        Friend Shared Sub UseImage(n As SWF.TreeNode, key As String)
            Dim tree = n.TreeView
            If tree Is Nothing OrElse String.IsNullOrEmpty(key) Then Return
            If tree.ImageList Is Nothing Then tree.ImageList = New SWF.ImageList()
            If tree.ImageList.Images.ContainsKey(key) Then Return
            Dim file = System.IO.Path.Combine(Host.ProjectPath, "Images", key)
            If System.IO.File.Exists(file) Then tree.ImageList.Images.Add(key, System.Drawing.Image.FromFile(file))
        End Sub
    End Class
End Namespace
