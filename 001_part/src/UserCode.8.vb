Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode
#Region "系统导航窗口"
    '************系统导航窗口载入事件******************
    ' 功能：通讯录树载入根节点和第一层子节点
    '**************************
    Public Sub 系统导航窗口载入通讯录树(ByVal e As Foxtable.FormEventArgs)
        Dim tree As TreeView = e.Form.Controls("通讯录树")
        Dim nodeRoot As TreeNode
        tree.Nodes.Clear()
        '根节点的父节点编号为0,其下一层由建立子类节点函数建立
        For Each rowRoot As DataRow In DataTables("通讯录").Select("[父节点编号] = 0")
            nodeRoot = tree.Nodes.Add(rowRoot("节点编号"), rowRoot("节点名称"), "AddrCloseFolder_16.ico")
            Functions.Execute("建立子类节点函数", rowRoot("节点编号"), nodeRoot)
            nodeRoot.Expand()
        Next
    End Sub
#End Region
End Module
