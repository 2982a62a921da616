' Table event handlers that keep the address-book forms in step with the current row. Click,
' double-click and key-up each pass the current row's 节点编号 to "递归查找父节点" and then run "展开通讯录节点".
' Double-click and Enter also click Btn_打开当前节点 on the open 通讯录管理 form. Editing is always
' cancelled.
Option Compare Text
Imports Foxtable
Public Module UserCode
    Public Sub PrepareEdit(e As RowColEventArgs) '单元格进入编辑状态前
        ' Cancelling here stops every cell of this table from entering edit mode.
        e.Cancel=true
    End Sub

    Public Sub DataColChanging(e As DataColEventArgs)
        If Not Forms("通讯录管理").Opened Then
            Return
        End If
        Dim change_button As Foxtable.WinForm.Button = Forms("通讯录管理").Controls("Btn_按钮可用")
        change_button.PerformClick
    End Sub

    Public Sub DoubleClick(e As CellClickEventArgs) '单元格被双击后
        Dim node_code as Integer
        If e.Table.Current IsNot Nothing Then
            ' CInt throws if 节点编号 is empty or non-numeric.
            node_code = CInt(e.Table.Current("节点编号"))
        Else
            Return
        End If
        Functions.Execute("递归查找父节点",node_code)
        Functions.Execute("展开通讯录节点")
        ' The lookup and expansion run even when this form is closed; only the button click needs
        ' it open.
        If Not Forms("通讯录管理").Opened Then
            Return
        End If
        Dim change_button As Foxtable.WinForm.Button = Forms("通讯录管理").Controls("Btn_打开当前节点")
        change_button.PerformClick
    End Sub

    Public Sub Click(e As CellClickEventArgs) '表格被单击后
        ' Unlike DoubleClick and KeyUp, this handler skips the lookup itself when the navigation
        ' form is closed.
        If Not Forms("系统导航窗口").Opened Then
            Return
        End If
        Dim treeview As Foxtable.WinForm.TreeView = Forms("系统导航窗口").Controls("通讯录树")
        Dim node_code as Integer
        If e.Table.Current IsNot Nothing Then
            node_code = CInt(e.Table.Current("节点编号"))
        Else
            Return
        End If
        Functions.Execute("递归查找父节点",node_code)
        Functions.Execute("展开通讯录节点")
    End Sub

    Public Sub KeyUp(e As Foxtable.KeyEventArgs) '按下并弹起键盘上的键时
        Dim node_code as Integer
        If e.Table.Current IsNot Nothing Then
            node_code = CInt(e.Table.Current("节点编号"))
        Else
            Return
        End If
        Functions.Execute("递归查找父节点",node_code)
        Functions.Execute("展开通讯录节点")
        If Not Forms("通讯录管理").Opened Then
            Return
        End If
        ' Any released key refreshes the tree, but only Enter also opens the node.
        If e.keycode = Keys.Enter Then
            Dim change_button As Foxtable.WinForm.Button = Forms("通讯录管理").Controls("Btn_打开当前节点")
            change_button.PerformClick
        End If
    End Sub


End Module
