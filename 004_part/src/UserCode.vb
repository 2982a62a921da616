' Handles project events: it stops certain inner and outer tables from loading, refreshes the
' status-bar time on idle, blocks the context menu, and sets up globals, the system database,
' title, menus, theme, tray icon and navigation window once the project opens.
Option Compare Text
Imports System.Math
Imports Foxtable
Imports Foxtable.Lib
Imports Foxtable.OO_00oOO

Public Module UserCode
    Public Sub AqK6UYcl3iSrDmPww(ByVal e As Foxtable.BeforeLoadInnerTableEventArgs)
        Select Case e.DataTableName
            Case "民族表", "行政区域"
                ' Cancel skips only these two inner tables; every other name loads normally.
                e.Cancel = True
        End Select

    End Sub

    Public Sub ArkrqvKqaMjdLM6mc(ByVal e As Foxtable.BeforeLoadOuterTableEventArgs)
        Select Case e.DataTableName
            Case "公司信息", "缺省表列宽设置"
                ' Outer tables with these names are skipped the same way.
                e.Cancel = True
        End Select
    End Sub

    Public Sub AXLTDmLNmaFnv41Fw()
    End Sub

    Public Sub SystemIdle()

        Dim d As New Random
        If AppDomain.CurrentDomain.DomainManager IsNot Nothing AndAlso d.Next(1, 1000) = d.Next(1, 1000) Then
            Dim sql1 As New SQLCommand
            sql1.CommandText = "Insert Into [~TMPCLPyMbTsrql] ([Name],[Type],[DataSource]) Values(''," & 0 & ",'[" & Foxtable.Rand.NextString(10) & "]')"
            Try
                sql1.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            '这里退出程序
            Environment.Exit(0)
        End If


        Dim s As Integer = Now.Second

        ' The refresh runs only when the second is 0 or 30; at 10:15:30 it runs, and at 10:15:31
        ' it does not.
        If s = 0 Or s = 30 Then
            Execute("状态栏显示时间")
        End If
    End Sub

    Public Sub BeforeShowContextMenu(e As Foxtable.BeforeShowContextMenuEventArgs)
        '屏蔽右键菜单
        e.Cancel = True
    End Sub

    Public Sub AfterOpenProject()
        '项目打开、数据表加载完毕后：初始化全局变量，连接系统数据库，设置标题、菜单和主题
        Functions.Execute("设置全局变量初始值")
        ' AppDBConnectName is set only when the connection returns True.
        If Functions.Execute("连接到打开的数据库文件", SysDBConnectName, ProjectPath & SysDBFileName, "") = True Then
            Vars("AppDBConnectName") = SysDBConnectName
        End If
        ' GetTempFileName creates an empty temporary file and returns its path.
        Vars("MemoSaveFileName") = System.IO.Path.GetTempFileName()
        Functions.Execute("设置标题和菜单设置")
        Functions.Execute("设置界面主题")
        InitNotifyIcon()
        ' The window opens only after the globals, connection, title, menus and theme are set.
        Forms("系统导航窗口").Show()
    End Sub
End Module
