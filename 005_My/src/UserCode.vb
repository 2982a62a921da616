' Event handlers for a memo tree table that keep the "备忘录管理" form in step with the selected row.
' For a row with content, the "备忘录内容" field is written to the scratch file named by
' Vars.Var("MemoSaveFileName"), loaded into the form's RichTextBox controls, and the file is then
' emptied. Node numbers 0 and 1 and node type "0" clear the boxes instead. The click handlers run
' the parent lookup and expand functions first, and touch the form only if it is open.
Option Compare Text
Imports Foxtable
Imports System.Windows.Forms
Public Module UserCode
    Sub PrepareEdit(ByVal e As RowColEventArgs)
        ' Setting Cancel stops every edit this event is raised for.
        e.Cancel = True
    End Sub
    Sub DataColChanging(e As DataColEventArgs)
        If Not Forms("备忘录管理").Opened Then Exit Sub
        ' Any column change clicks the form's "按钮可用" button, but only while the form is open.
        DirectCast(Forms("备忘录管理").Controls("按钮可用"), Foxtable.WinForm.Button).PerformClick()
    End Sub
    '当前行改变
    Sub CurrentChanged(ByVal e As TableEventArgs)
        If e.Table.Current Is Nothing Then Exit Sub
        Dim dr As Foxtable.DataRow = e.Table.Current.DataRow
        ' Rows still in the Added state are skipped, so the boxes keep their previous text.
        If dr.RowState = Foxtable.DataRowState.Added Then Exit Sub
        If Not Forms("备忘录管理").Opened Then Exit Sub
        Dim RichEdit As RichTextBox = Forms("备忘录管理").Controls("PanelMemo").BaseControl.Controls("MemoText")
        Dim MemoList As RichTextBox = Forms("备忘录管理").Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
        ' These rows are shown with no memo, and clearing both boxes stops the previous row's text
        ' from staying on screen.
        If dr("节点编号") = 0 Or dr("节点编号") = 1 Or dr("节点类型") = "0" Then
            RichEdit.Clear()
            MemoList.Clear()
            Exit Sub
        End If
        If dr.SQLLoadFile("备忘录内容", Vars.Var("MemoSaveFileName")) Then
            RichEdit.LoadFile(Vars.Var("MemoSaveFileName"))
            MemoList.LoadFile(Vars.Var("MemoSaveFileName"))
            ' Emptying the scratch file after both loads means its content is not left there for
            ' the next row.
            FileSys.WriteAllText(Vars.Var("MemoSaveFileName"), "", False)
        Else
            RichEdit.Clear()
            MemoList.Clear()
        End If
    End Sub
    '双击
    Sub DoubleClick(ByVal e As CellClickEventArgs)
        Dim InitNodeNumber As Integer
        If e.Table.Current IsNot Nothing Then
            InitNodeNumber = e.Table.Current("节点编号")
        Else
            Exit Sub
        End If
        ' The lookup and expand run before the open check, so they happen even when the form is
        ' closed.
        Functions.Execute("递归查找备忘录父节点", InitNodeNumber)
        Functions.Execute("展开备忘录节点")
        If Not Forms("备忘录管理").Opened Then Exit Sub
        Dim OpenNodeButton As WinForm.Button = DirectCast(Forms("备忘录管理").Controls("打开当前节点"), WinForm.Button)
        OpenNodeButton.PerformClick()
    End Sub
    '单击事件
    Sub Click(ByVal e As CellClickEventArgs)
        Dim InitNodeNumber As Integer
        If e.Table.Current IsNot Nothing Then
            InitNodeNumber = e.Table.Current("节点编号")
        Else
            Exit Sub
        End If
        Dim dr As Foxtable.DataRow = e.Table.Current.DataRow '备忘录表的DataRow
        Functions.Execute("递归查找备忘录父节点", InitNodeNumber)
        Functions.Execute("展开备忘录节点")
        If Not Forms("备忘录管理").Opened Then Exit Sub '如果备忘录管理窗体没有打开，退出
        Dim MemoList As RichTextBox = Forms("备忘录管理").Controls("SplitWinMemo").Panel1.BaseControl.Controls("MemoListText")
        ' This is the same rule as in CurrentChanged, but here those rows also become read-only
        ' and the list box is disabled, while all other rows re-enable editing.
        If e.Table.Current("节点类型") = "0" Or e.Table.Current("节点编号") = 0 Or e.Table.Current("节点编号") = 1 Then
            e.Table.AllowEdit = False
            MemoList.Enabled = False
            MemoList.Clear()
        Else
            e.Table.AllowEdit = True
            MemoList.Enabled = True
            If dr.SQLLoadFile("备忘录内容", Vars.Var("MemoSaveFileName")) Then
                MemoList.LoadFile(Vars.Var("MemoSaveFileName"))
                ' As in CurrentChanged, the scratch file is emptied once it has been loaded.
                FileSys.WriteAllText(Vars.Var("MemoSaveFileName"), "", False)
            Else
                MemoList.Clear()
            End If
        End If
    End Sub
    Sub KeyUp(ByVal e As Foxtable.KeyEventArgs)
    End Sub
End Module
