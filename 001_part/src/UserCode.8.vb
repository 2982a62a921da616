' Fills the navigation window's two trees when it loads. Each contacts root (父节点编号 0) is added,
' built down through every folder level by 建立子类节点函数 and 建立通讯录各层子节点, then expanded. The memo tree
' gets only its root row, 节点编号 0, with a blank child, and its lower levels load on expansion.
' Without that root row the memo tree is left untouched, not even cleared.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode
#Region "系统导航窗口"
    '************系统导航窗口载入事件******************
    ' 功能：通讯录树载入根节点和其下各层子节点；备忘录树载入根节点，展开时加载第一层
    '**************************
    Public Sub 系统导航窗口载入(ByVal e As Foxtable.FormEventArgs)
        Dim tree As TreeView = e.Form.Controls("通讯录树")
        Dim nodeRoot As TreeNode
        tree.Nodes.Clear()
        '根节点的父节点编号为0,其下每一层由建立子类节点函数建立
        For Each rowRoot As DataRow In DataTables("通讯录").Select("[父节点编号] = 0")
            nodeRoot = tree.Nodes.Add(rowRoot("节点编号"), rowRoot("节点名称"), "AddrCloseFolder_16.ico")
            Functions.Execute("建立子类节点函数", rowRoot("节点编号"), nodeRoot)
            建立通讯录各层子节点(nodeRoot)
            nodeRoot.Expand()
        Next

        '备忘录树:添加根节点(节点编号0),展开时由备忘录树的BeforeExpand事件加载第一级节点
        Dim mTree As TreeView = e.Form.Controls("备忘录树")
        Dim mRow As DataRow = DataTables("备忘录").Find("节点编号 = 0")
        If mRow Is Nothing Then Exit Sub
        mTree.Nodes.Clear()
        nodeRoot = mTree.Nodes.Add("0", mRow("节点名称"), "MemoFolderClose_16.ico")
        ' The blank child gives the root an expander, as the loader does for folders.
        nodeRoot.Nodes.Add("")
        nodeRoot.Expand()
    End Sub
#End Region
End Module
