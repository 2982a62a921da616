' Global Foxtable functions, each taking an Object array of arguments and returning an Object,
' that open an Access connection, create and apply program settings, and manage the two
' hierarchical tables 通讯录 and 备忘录 shown as trees. Settings created by the variable-initialising
' function are read through Vars.Var by the title, theme, table-style, query and memo-copy
' functions, so that function must run first. Tree nodes carry each row's 节点编号 in their Name,
' which ties the child-building, copy, delete and expand functions to the table rows. Functions
' reach one another by registered name through Functions.Execute. The parent-search functions fill
' the shared CurrentAddrNodeIDSet and CurrentMemoNodeIDSet, which the matching expand functions
' then walk.
Option Compare Text
Imports Foxtable
Imports Foxtable.UserFunction
Imports Foxtable.RibbonMenu
Imports Foxtable.WinForm

Public Module UserCode
#Region "//<<NAME_Start>>AxwetA26W0oRxYSlY: 连接到打开的数据库文件"
    ' Args(0): System.String 
    ' Args(1): System.String 
    ' Args(2): System.String 
    '返回值必须是Object类型
    Function AxwetA26W0oRxYSlY(ByVal Args As Object()) As Object
        ' Args(0) is used only as the key of the Foxtable connection and of the 数据源名称 lookup,
        ' Args(1) is the Access file path and Args(2) the password. The result is a boxed Boolean:
        ' False when the user declines to pick a file or the connection test fails, otherwise
        ' True.
        Dim sDBFileName As String = Args(0)
        Dim sConnectString As String
        Dim sDBName As String = Args(1)
        Dim sPWD As String = Args(2)

        ' bResult becomes True only when the user picked a replacement file in the dialog; it
        ' decides whether the new path is stored at the end.
        Dim bResult As Boolean = False

        '如果数据库不存在
        If Not FileSys.FileExists(sDBName) Then

            Dim sHint As String = "数据库文件[" & sDBName & "]丢失,是否重新选择文件?"

            '选择“否”则返回
            Dim dResult As DialogResult = MessageBox.Show(sHint, "错误提示", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            ' Answering No stops here with nothing connected. Cancelling the file dialog instead
            ' keeps the old, missing path, and any connection attempt below then uses it.
            If dResult = System.Windows.Forms.DialogResult.No Then
                Return False
            End If

            Dim objDialog As OpenFileDialog = New OpenFileDialog
            objDialog.Filter = "Access文件|*.mdb"
            If objDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                sDBName = objDialog.FileName           '取得文件名
                bResult = True
            End If
        End If

        '如果还没连接,则建立数据库连接
        If Not Connections.Contains(sDBFileName) Then '判断是否有名为....的连接

            ' An empty password leaves out the Jet password clause entirely; any other value is
            ' appended after the Jet OLEDB:Database Password setting.
            If sPWD = "" Then
                sConnectString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBName & ";Persist Security Info= False"
            Else
                sConnectString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBName & ";Persist Security Info=True;Jet OLEDB:Database Password= " & sPWD
            End If

            '尝试连接 Access 数据库
            Dim sErrorText As String = ""
            ' TryConnect tests the string before it is registered, so a string that fails the test
            ' is never added to Connections; sErrorText receives the reason, but only a generic
            ' message is shown.
            If Connections.TryConnect(sConnectString, sErrorText) = False Then
                MessageBox.Show("数据库连接错误,请重新设置!", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' Registration happens only after a successful test. An already registered name skips
            ' this whole block, so a file picked above does not replace the path of a live
            ' connection.
            Connections.Add(sDBFileName, sConnectString)
        End If

        '设置默认数据库名为选择的数据库
        If bResult = True Then
            ' The chosen path is kept in DBConnectName and written back to the 数据库信息表 row whose
            ' 数据源名称 equals the connection name; if no such row exists, only the variable changes.
            Vars.Var("DBConnectName") = sDBName
            Dim sFilter As String = "数据源名称 = '" & sDBFileName & "'"
            Dim rowDBInfo As DataRow = DataTables("数据库信息表").Find(sFilter)
            If Not rowDBInfo Is Nothing Then
                rowDBInfo.Item("数据库名") = sDBName
                rowDBInfo.Save()
            End If
        End If

        Return True
    End Function
#End Region


#Region "//<<NAME_Start>>AXIvpKdPAytX8CHIO: 检查是否有中文字符函数"
    ' Args(0): System.String 
    '返回值必须是Object类型
    Function AXIvpKdPAytX8CHIO(ByVal Args As Object()) As Object
        ' The class covers the CJK range U+4E00 to U+9FA5, so one such character anywhere gives
        ' True: "ab中" returns True, while "abc" or an empty string returns False.
        Dim objRegex As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[\u4e00-\u9fa5]")
        Dim sInput As String = Args(0)
        If objRegex.IsMatch(sInput) Then
            Return True
        Else
            Return False
        End If

    End Function
#End Region


#Region "//<<NAME_Start>>ACrJzqCHUSZgM1itP: 设置全局变量初始值"
    '返回值必须是Object类型
    Function ACrJzqCHUSZgM1itP(ByVal Args As Object()) As Object
        ' Each setting this module reads through Vars.Var is created here, so this must run before
        ' the title, theme and table-style functions; Vars.Add fixes each variable's type together
        ' with its starting value.
        Vars.Add("AppTitle", GetType(System.String), "欢迎使用科远精英个人商务助理系统")
        Vars.Add("AppVersion", GetType(System.String), "2.00 Build20250329")
        Vars.Add("SoftVersion", GetType(System.String), "标准版")
        Vars.Add("DBVersion", GetType(System.String), "1.10")
        Vars.Add("CompanyName", GetType(System.String), "星辰软件工作室")
        ' AppVisualStyle is the key the theme and table-style functions switch on;
        ' Office2010Silver matches one of their named cases.
        Vars.Add("AppVisualStyle", GetType(System.String), "Office2010Silver")
        ' DBConnectName is later filled with a file path by the connection function, while the
        ' tree-building queries use AppDBConnectName as a connection name.
        Vars.Add("DBConnectName", GetType(System.String), "")
        Vars.Add("AppDBConnectName", GetType(System.String), "")
        Vars.Add("ConnectDBType", GetType(System.Int32), 0)
        Vars.Add("ConnectDBHost", GetType(System.String), "")
        Vars.Add("ConnectDBFileName", GetType(System.String), "")
        Vars.Add("ConnectDBUser", GetType(System.String), "")
        Vars.Add("ConnectDBPassWord", GetType(System.String), "")
        Vars.Add("ConnectDBVersion", GetType(System.String), "1.00")
        Vars.Add("DBFileBackupPath", GetType(System.String), 500)
        Vars.Add("AppUserName", GetType(System.String), "")
        Vars.Add("AppPassWord", GetType(System.String), "")
        Vars.Add("bFirstRun", GetType(System.Boolean), True)
        Vars.Add("FirstPage", GetType(System.String), "")
        Vars.Add("MemoSaveFileName", GetType(System.String), "")
        Vars.Add("bSaveUer", GetType(System.Boolean), True)
        Vars.Add("bSavePwd", GetType(System.Boolean), True)
        Vars.Add("bHideMenu", GetType(System.Boolean), True)
        Vars.Add("Trial_Max_Record", GetType(System.Int32), 100)
        Vars.Add("g_EditFlag", GetType(System.Int32), 0)

    End Function
#End Region


#Region "//<<NAME_Start>>AhNCAsavfK4bpYTbk: 设置标题和菜单设置"
    '返回值必须是Object类型
    Function AhNCAsavfK4bpYTbk(ByVal Args As Object()) As Object

        ' With the initial values, the title reads the welcome text, the version string and the
        ' edition, joined by two spaces each. The icon below is loaded from the Images folder
        ' under ProjectPath, and System.Drawing.Icon throws if that file is missing.
        BaseMainForm.Text = Vars.Var("AppTitle") & "  " & Vars.Var("AppVersion") & "  " & Vars.Var("SoftVersion")
        '设置主窗体图标
        BaseMainForm.Icon = New System.Drawing.Icon(ProjectPath & "\Images\ECSPBA.ico")
        ' The application menu is emptied and hidden, which leaves the quick access toolbar as the
        ' visible command strip.
        ApplicationMenu.BottomItems.Clear()
        ApplicationMenu.DropdownWidth = 150
        '清按钮
        ApplicationMenu.RightItems.Clear()
        '设置菜单栏隐藏还是显示
        ApplicationMenu.Visible = False
        '设置快速工具按钮显示
        QAT.Visible = True
        '不显示表格标题
        TableCaptionVisible = False

    End Function
#End Region


#Region "//<<NAME_Start>>ANaQPclVQgBwOpEtR: 设置界面主题"
    '返回值必须是Object类型
    Function ANaQPclVQgBwOpEtR(ByVal Args As Object()) As Object

        ' Option Compare Text makes these Case labels match regardless of letter case. Each case
        ' sets the ribbon, grid and control themes together; only Office2013Green pairs them with
        ' a differently named control theme, VS2013Green.
        Select Case Vars.Var("AppVisualStyle")
            Case "Office2010Blue"
                RibbonTheme = "Office2010Blue"
                GridTheme = "Office2010Blue"
                ControlTheme = "Office2010Blue"

            Case "Office2010Silver"
                RibbonTheme = "Office2010Silver"
                GridTheme = "Office2010Silver"
                ControlTheme = "Office2010Silver"

            Case "Office2010Black"
                RibbonTheme = "Office2010Black"
                GridTheme = "Office2010Black"
                ControlTheme = "Office2010Black"
            Case "Office2013Green"
                RibbonTheme = "Office2013Green"
                GridTheme = "Office2013Green"
                ControlTheme = "VS2013Green"
            Case "VS2013Red"
                RibbonTheme = "VS2013Red"
                GridTheme = "VS2013Red"
                ControlTheme = "VS2013Red"
            Case Else                                                           '如果数据库中的皮肤名称为空或其他,设置一个默认值
                RibbonTheme = "Office2010Silver"
                GridTheme = "Office2010Silver"
                ControlTheme = "Office2010Silver"
        End Select

        ' Every loaded table gets a transparent empty area whichever case was chosen above.
        For Each dt As DataTable In DataTables
            '背景设置
            dt.SysStyles("EmptyArea").BackColor = System.Drawing.Color.Transparent            '表尾部的背影透明化
        Next

        ' Only opened forms are re-themed, and they receive the raw AppVisualStyle value. For an
        ' unrecognised name, the forms therefore get that name while the ribbon, grid and controls
        ' fall back to Office2010Silver.
        For Each formItem As Form In Forms
            If formItem.Opened Then
                formItem.SetTheme(Vars.Var("AppVisualStyle"))
            End If

        Next

    End Function
#End Region


#Region "//<<NAME_Start>>Am4t3N2lLFJyc0o1K: 设置表格样式"
    ' Args(0): System.String 
    '返回值必须是Object类型
    Function Am4t3N2lLFJyc0o1K(ByVal Args As Object()) As Object
        ' Args(0) must name a table present in Tables. The current-row and focus-cell colours
        ' follow the theme with black text in every case, and an unknown style gets the same light
        ' sky blue as Office2010Blue and Office2010Black.
        Dim strTableName As String = Args(0)

        Select Case Vars.Var("AppVisualStyle")
            Case "Office2010Blue"
                Tables(strTableName)("CurrentRow").BackColor = System.Drawing.Color.LightSkyBlue '设置表格当前行的颜色
                Tables(strTableName)("CurrentRow").ForeColor = System.Drawing.Color.Black '设置表格当前行的前景色
                Tables(strTableName)("Focus").BackColor = System.Drawing.Color.LightSkyBlue '设置表格焦点单元格的颜色
                Tables(strTableName)("Focus").ForeColor = System.Drawing.Color.Black '设置表格焦点单元格的前景色
            Case "Office2010Silver"
                Tables(strTableName)("CurrentRow").BackColor = System.Drawing.Color.LightGray '设置表格当前行的颜色
                Tables(strTableName)("CurrentRow").ForeColor = System.Drawing.Color.Black '设置表格当前行的前景色
                Tables(strTableName)("Focus").BackColor = System.Drawing.Color.LightGray '设置表格焦点单元格的颜色
                Tables(strTableName)("Focus").ForeColor = System.Drawing.Color.Black '设置表格焦点单元格的前景色
            Case "Office2010Black"
                Tables(strTableName)("CurrentRow").BackColor = System.Drawing.Color.LightSkyBlue '设置表格当前行的颜色
                Tables(strTableName)("CurrentRow").ForeColor = System.Drawing.Color.Black '设置表格当前行的前景色
                Tables(strTableName)("Focus").BackColor = System.Drawing.Color.LightSkyBlue '设置表格焦点单元格的颜色
                Tables(strTableName)("Focus").ForeColor = System.Drawing.Color.Black '设置表格焦点单元格的前景色
            Case "Office2013Green"
                Tables(strTableName)("CurrentRow").BackColor = System.Drawing.Color.DarkSeaGreen '设置表格当前行的颜色
                Tables(strTableName)("CurrentRow").ForeColor = System.Drawing.Color.Black '设置表格当前行的前景色
                Tables(strTableName)("Focus").BackColor = System.Drawing.Color.DarkSeaGreen '设置表格焦点单元格的颜色
                Tables(strTableName)("Focus").ForeColor = System.Drawing.Color.Black '设置表格焦点单元格的前景色
            Case "VS2013Red"
                Tables(strTableName)("CurrentRow").BackColor = System.Drawing.Color.DarkSalmon '设置表格当前行的颜色
                Tables(strTableName)("CurrentRow").ForeColor = System.Drawing.Color.Black '设置表格当前行的前景色
                Tables(strTableName)("Focus").BackColor = System.Drawing.Color.DarkSalmon '设置表格焦点单元格的颜色
                Tables(strTableName)("Focus").ForeColor = System.Drawing.Color.Black '设置表格焦点单元格的前景色
            Case Else
                Tables(strTableName)("CurrentRow").BackColor = System.Drawing.Color.LightSkyBlue '设置表格当前行的颜色
                Tables(strTableName)("CurrentRow").ForeColor = System.Drawing.Color.Black '设置表格当前行的前景色
                Tables(strTableName)("Focus").BackColor = System.Drawing.Color.LightSkyBlue '设置表格焦点单元格的颜色
                Tables(strTableName)("Focus").ForeColor = System.Drawing.Color.Black '设置表格焦点单元格的前景色
        End Select

        '设置表格头行高
        Tables(strTableName).SetHeaderRowHeight(25)
        ' The header height of 25 and row height of 24 are the same for all themes. The grid line
        ' colour is set on the Normal system style of the underlying DataTable, not on the Table
        ' view.
        Tables(strTableName).DefaultRowHeight = 24
        Tables(strTableName)("EmptyArea").BackColor = System.Drawing.Color.Transparent      '表尾部的背影透明化
        '设置表格线
        Tables(strTableName).DataTable.SysStyles("Normal").BorderColor = System.Drawing.Color.DarkGray      '正常情况下表格线的颜色

    End Function
#End Region


#Region "//<<NAME_Start>>ARINkiK9Ty1AOe3Lz: 删除子节点"
    ' Args(0): Foxtable.WinForm.TreeNode 
    ' Args(1): Foxtable.DataTable 
    '返回值必须是Object类型
    Function ARINkiK9Ty1AOe3Lz(ByVal Args As Object()) As Object

        ' Args(0) is the tree node to remove and Args(1) the table holding the node rows; the
        ' node's Name carries its 节点编号, which is how the row is found. A node with an empty name
        ' or without a matching row is left alone, and the result is still True.
        Dim nodeSelected As TreeNode = Args(0)
        Dim dataTableInfo As DataTable = Args(1)
        If nodeSelected.Name = "" Then
            Return True
        End If
        Dim rowInfo As DataRow = dataTableInfo.Find("节点编号 = " & nodeSelected.Name)
        If rowInfo Is Nothing Then
            Return True
        End If
        ' A 节点类型 of 1 marks a leaf entry, so only its own row and tree node are removed; Save
        ' after Delete persists the row removal.
        If rowInfo.Item("节点类型") = "1" Then '如果当前节点为数据节点
            rowInfo.Delete()
            nodeSelected.Delete()
            rowInfo.Save()
            Return True
        End If

        ' For a folder, every descendant from AllNodes is passed to the registered 删除子节点 function,
        ' which is this routine. The descendants are handled before the folder's own row and node
        ' are deleted, so subtree rows leave the table as well as the tree.
        Dim nodeTmp As TreeNode
        For Each nodeTmp In nodeSelected.AllNodes
            Functions.Execute("删除子节点", nodeTmp, dataTableInfo)
        Next
        rowInfo.Delete()
        nodeSelected.Delete()
        rowInfo.Save()
        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>AFDVFX7shMCdJa8hD: 建立子类节点函数"
    ' Args(0): System.Int32 
    ' Args(1): Foxtable.WinForm.TreeNode 
    '返回值必须是Object类型
    Function AFDVFX7shMCdJa8hD(ByVal Args As Object()) As Object

        '声明函数中将使用的变量
        Dim lNodeID As Integer = Args(0)
        ' Args(0) is the parent 节点编号 and Args(1) the tree node that receives the children; only
        ' one level is added, with no recursion.
        Dim objTreeNode As TreeNode = Args(1)
        Dim objNewTreeNode As TreeNode
        Dim objDataRow As DataRow
        ' Children are read from the backend through the AppDBConnectName connection, with {通讯录}
        ' naming the table. They are ordered by 节点类型 and then 节点索引, so folders (type 0) come
        ' before entries and each group keeps its saved order.
        Dim strSQL As String = "Select  [节点编号], [节点名称] ,[节点类型] From {通讯录} Where [父节点编号] = " & lNodeID & " Order By 节点类型,节点索引"

        Dim objCommand As New SQLCommand
        objCommand.ConnectionName = Vars.Var("AppDBConnectName")
        objCommand.CommandText = strSQL
        Dim objTable As DataTable = objCommand.ExecuteReader()
        ' When ExecuteReader gives Nothing, the function reports False and adds no nodes.
        If objTable Is Nothing Then Return False
        Dim objTreeView As TreeView = Forms("系统导航窗口").Controls("通讯录树")

        For Each objDataRow In objTable.DataRows
            If objDataRow.Item("节点类型") = "0" Then
                ' The 节点编号 becomes the new node's Name, which the delete, copy and expand
                ' functions later match against; folders and entries differ only in icon.
                objNewTreeNode = objTreeNode.Nodes.Add(objDataRow.Item("节点编号"), objDataRow.Item("节点名称"), "AddrCloseFolder_16.ico")
            Else
                objNewTreeNode = objTreeNode.Nodes.Add(objDataRow.Item("节点编号"), objDataRow.Item("节点名称"), "Man.ico")
            End If
        Next

        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>Ah2MhmH5rPGqKVAjq: 复制子类子节点（递归函数）"
    ' Args(0): System.Int32 
    ' Args(1): System.Int32 
    ' Args(2): Foxtable.WinForm.TreeNode 
    '返回值必须是Object类型
    Function Ah2MhmH5rPGqKVAjq(ByVal Args As Object()) As Object
        '复制一个主类下的子节点,注意，是类下，而不是主节点下
        Dim lParentID As Integer = Args(0)                      '复制节点的父节点编号
        ' Args(0) is the 节点编号 whose children are copied, Args(1) the 节点编号 of the copy they go
        ' under, and Args(2) that copy's tree node; the row for Args(0) itself is not copied.
        Dim lNewParentID As Integer = Args(1)                   '新的父节点的节点编号
        Dim lNodeID As Integer
        Dim objParentNode As TreeNode = Args(2)                 '新的父节点对一个的树节点
        Dim objNewNode As TreeNode

        '取得所有的父节点编号为lParentID的行
        Dim listDataRow As List(Of DataRow) = DataTables("通讯录").Select("[父节点编号] = " & lParentID)
        For Each rowLoop As DataRow In listDataRow              '对每一行逐一添加
            ' FindRow gives the row's position in the 通讯录 Table view, or a negative value when the
            ' row is not in that view; such rows are skipped together with their subtree.
            Dim lRowNo As Integer = Tables("通讯录").FindRow(rowLoop)       '定位到要复制的行
            If lRowNo >= 0 Then
                ' A fresh 节点编号 is fetched for each row before cloning, and the clone then gets it
                ' and the new parent number, so the copy does not keep its source's number.
                lNodeID = Functions.Execute("计算最大节点编号")
                Tables("通讯录").Position = lRowNo
                Tables("通讯录").Current.Clone()
                Tables("通讯录").Current.Item("节点编号") = lNodeID
                Tables("通讯录").Current.Item("父节点编号") = lNewParentID
                If rowLoop.Item("节点类型") = "0" Then          '如果是节点类型是 文件夹
                    objNewNode = objParentNode.Nodes.Add(lNodeID, rowLoop.Item("节点名称"), "AddrCloseFolder_16.ico")
                Else
                    objNewNode = objParentNode.Nodes.Add(lNodeID, rowLoop.Item("节点名称"), "Man_16.ico")
                End If

                ' For a folder, the registered 复制子节点 function is called with the source row's
                ' original 节点编号 as the parent to copy from and the new lNodeID as the parent to
                ' copy into. For example, a source folder 6 copied as 21 leads to a call with 6
                ' and 21, so 6's children are copied under 21.
                If rowLoop.Item("节点类型") = "0" Then          '如果是节点类型是 文件夹，需要添加下级各点
                    Functions.Execute("复制子节点", rowLoop.Item("节点编号"), lNodeID, objNewNode)
                End If

            End If
        Next

        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>AjKiMixpxUPvQ3249: 获取未使用的最小的节点编号函数"
    '返回值必须是Object类型
    Function AjKiMixpxUPvQ3249(ByVal Args As Object()) As Object
        '返回未使用的最小的节点编号

        Dim lNodeNumber As Integer = DataTables("通讯录").Compute("Max(节点编号)")
        Dim lFree As Integer = 0
        Dim drLoop As DataRow
        Dim m As Integer
        ' The loop probes 1, 2, 3 and upward to the current maximum and stops at the first number
        ' with no row. For numbers 1, 2 and 4, the maximum is 4 and the result is 3; for 1, 2 and
        ' 3 there is no gap, the loop runs out, and m ends at 4, one past the maximum.
        For m = 1 To lNodeNumber
            drLoop = DataTables("通讯录").Find("节点编号 = " & m & "")
            If drLoop Is Nothing Then
                Exit For
            End If
        Next
        If m = lNodeNumber Then
            m = m + 1
        End If

        Return m

    End Function
#End Region


#Region "//<<NAME_Start>>AM4ZMFM57VA2WdCdh: 计算全部字段内容"
    ' Args(0): Foxtable.DataRow 
    '返回值必须是Object类型
    Function AM4ZMFM57VA2WdCdh(ByVal Args As Object()) As Object
        ' 全部字段内容 is rebuilt from scratch: it is cleared first so repeated calls do not pile text
        ' up. A Nothing row returns False without changes.
        Dim rowInfo As DataRow = Args(0)
        If rowInfo Is Nothing Then Return False
        rowInfo.Item("全部字段内容") = ""

        Dim col As Foxtable.Col
        For Each col In Tables("通讯录").Cols
            ' Structural columns (numbering, type, index, timestamps, the picture column and the
            ' target column itself) hit an empty Case and add nothing. Every other non-null
            ' numeric, date or text column appends a space and its value, in column order.
            Select Case col.Name
                Case "节点编号", "父节点编号", "节点名称拼音"
                Case "节点类型", "节点索引"
                Case "创建日期", "更新日期"
                Case "相关图片"
                Case "全部字段内容"
                Case Else
                    If rowInfo.IsNull(col.Name) = False Then
                        If col.IsNumeric() Then
                            rowInfo.Item("全部字段内容") = rowInfo.Item("全部字段内容") & " " & rowInfo.Item(col.Name)
                        End If
                        '取得日期
                        If col.IsDate() Then
                            ' Dates are written as year, month and day with Chinese unit
                            ' characters. For example, a text column holding abc followed by a
                            ' date column holding 2 January 2000 gives " abc 2000年01月02日", with a
                            ' leading space.
                            rowInfo.Item("全部字段内容") = rowInfo.Item("全部字段内容") & " " & Format(rowInfo.Item(col.Name), "yyyy年MM月dd日")
                        End If
                        If col.IsString() Then
                            rowInfo.Item("全部字段内容") = rowInfo.Item("全部字段内容") & " " & rowInfo.Item(col.Name)
                        End If
                        If col.IsBoolean() Then
                        End If
                    End If
            End Select
        Next
        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>AgHNTmiRSpp5lPA1O: 建立备忘录子类节点函数"
    ' Args(0): System.Int32 
    ' Args(1): Foxtable.WinForm.TreeNode 
    '返回值必须是Object类型
    Function AgHNTmiRSpp5lPA1O(ByVal Args As Object()) As Object
        '声明函数中将使用的变量 
        Dim lNodeID As Integer = Args(0)
        ' Works like the 通讯录 child-building function but against {备忘录} with memo icons: Args(0) is
        ' the parent 节点编号, and Args(1) is the node that receives one level of children.
        Dim objTreeNode As TreeNode = Args(1)
        Dim objNewTreeNode As TreeNode
        Dim objDataRow As DataRow
        Dim strSQL As String = "Select  [节点编号], [节点名称] ,[节点类型] From {备忘录} Where [父节点编号] = " & lNodeID & " Order By 节点类型,节点索引"

        Dim objCommand As New SQLCommand
        objCommand.ConnectionName = Vars.Var("AppDBConnectName")
        objCommand.CommandText = strSQL
        Dim objTable As DataTable = objCommand.ExecuteReader()
        ' When the reader gives Nothing, no nodes are added and the result is False.
        If objTable Is Nothing Then Return False
        Dim objTreeView As TreeView = Forms("系统导航窗口").Controls("备忘录树")

        For Each objDataRow In objTable.DataRows
            If objDataRow.Item("节点类型") = "0" Then
                objNewTreeNode = objTreeNode.Nodes.Add(objDataRow.Item("节点编号"), objDataRow.Item("节点名称"), "MemoFolderClose16.ico")
            Else
                objNewTreeNode = objTreeNode.Nodes.Add(objDataRow.Item("节点编号"), objDataRow.Item("节点名称"), "MemoClose16.ico")
            End If
        Next

        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>AcoR6dr9xkMKNOBP4: 计算全部字段内容"
    ' Args(0): Foxtable.DataRow 
    '返回值必须是Object类型
    Function AcoR6dr9xkMKNOBP4(ByVal Args As Object()) As Object

        ' Uses the same concatenation as the 通讯录 version, driven by the columns of the 备忘录 Table;
        ' this list has no 相关图片 case, so only numbering, type, index, date and target columns are
        ' excluded.
        Dim rowInfo As DataRow = Args(0)
        If rowInfo Is Nothing Then Return False
        rowInfo.Item("全部字段内容") = ""

        Dim col As Foxtable.Col
        For Each col In Tables("备忘录").Cols
            Select Case col.Name
                Case "节点编号", "父节点编号", "节点名称拼音"
                Case "节点类型", "节点索引"
                Case "创建日期", "更新日期"
                Case "全部字段内容"
                Case Else
                    If rowInfo.IsNull(col.Name) = False Then
                        If col.IsNumeric() Then
                            rowInfo.Item("全部字段内容") = rowInfo.Item("全部字段内容") & " " & rowInfo.Item(col.Name)
                        End If
                        '取得日期
                        If col.IsDate() Then
                            rowInfo.Item("全部字段内容") = rowInfo.Item("全部字段内容") & " " & Format(rowInfo.Item(col.Name), "yyyy年MM月dd日")
                        End If
                        If col.IsString() Then
                            rowInfo.Item("全部字段内容") = rowInfo.Item("全部字段内容") & " " & rowInfo.Item(col.Name)
                        End If
                        If col.IsBoolean() Then
                        End If
                    End If
            End Select
        Next
        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>A3AigvD79ocQxuWL5: 复制备忘录子节点（递归函数）"
    ' Args(0): System.Int32 
    ' Args(1): System.Int32 
    ' Args(2): Foxtable.WinForm.TreeNode 
    '返回值必须是Object类型
    Function A3AigvD79ocQxuWL5(ByVal Args As Object()) As Object
        '复制一个主类下的子节点,注意，是类下，而不是主节点下
        Dim lParentID As Integer = Args(0)                      '复制节点的父节点编号
        ' The arguments match the 通讯录 copy function: source parent number, new parent number, and
        ' the new parent's tree node.
        Dim lNewParentID As Integer = Args(1)                   '新的父节点的节点编号
        Dim lNodeID As Integer
        Dim objParentNode As TreeNode = Args(2)                 '新的父节点对一个的树节点
        Dim objNewNode As TreeNode

        '取得所有的父节点编号为lParentID的行
        Dim listDataRow As List(Of DataRow) = DataTables("备忘录").Select("[父节点编号] = " & lParentID)
        For Each rowLoop As DataRow In listDataRow              '对每一行逐一添加
            Dim lRowNo As Integer = Tables("备忘录").FindRow(rowLoop)       '定位到要复制的行
            If lRowNo >= 0 Then
                ' A new number is fetched for each row from the registered 计算备忘录最大节点编号 function
                ' before the row is cloned and renumbered.
                lNodeID = Functions.Execute("计算备忘录最大节点编号")
                Tables("备忘录").Position = lRowNo
                Tables("备忘录").Current.Clone()
                Tables("备忘录").Current.Item("节点编号") = lNodeID
                Tables("备忘录").Current.Item("父节点编号") = lNewParentID

                Tables("备忘录").Current.Save()             '保存，为该行创建Row对象
                Dim m_RowTarget As DataRow = Tables("备忘录").Current.DataRow

                ' The memo body in 备忘录内容 is copied through a file. It is loaded from the source
                ' row into the file named by MemoSaveFileName and inserted into the saved target
                ' row, and the file is then emptied so its content is not left for the next copy.
                rowLoop.SQLLoadFile("备忘录内容", Vars.Var("MemoSaveFileName"))
                m_RowTarget.SQLInsertFile("备忘录内容", Vars.Var("MemoSaveFileName"))
                FileSys.WriteAllText(Vars.Var("MemoSaveFileName"), "", False)


                If rowLoop.Item("节点类型") = "0" Then          '如果是节点类型是 文件夹
                    objNewNode = objParentNode.Nodes.Add(lNodeID, rowLoop.Item("节点名称"), "MemoFolderClose16.ico")
                Else
                    objNewNode = objParentNode.Nodes.Add(lNodeID, rowLoop.Item("节点名称"), "MemoClose16.ico")
                End If

                ' Folders recurse with the source's original 节点编号 and the new number, so the
                ' copied subtree keeps its shape under the new folder.
                If rowLoop.Item("节点类型") = "0" Then          '如果是节点类型是 文件夹，需要添加下级各点
                    Functions.Execute("复制备忘录子节点", rowLoop.Item("节点编号"), lNodeID, objNewNode)
                End If

            End If

        Next

        Return True


    End Function
#End Region


#Region "//<<NAME_Start>>AmodXDNnpiWeP0oOR: 获取未使用的最小的节点编号函数"
    '返回值必须是Object类型
    Function AmodXDNnpiWeP0oOR(ByVal Args As Object()) As Object
        '返回未使用的最小的节点编号

        Dim lNodeNumber As Integer = DataTables("备忘录").Compute("Max(节点编号)")
        Dim lFree As Integer = 0
        Dim drLoop As DataRow
        Dim m As Integer

        ' Runs the same search as the 通讯录 version, on 备忘录: it finds the smallest number from 1
        ' upward with no row, or one past the maximum when every number up to the maximum is used.
        ' For example, 1 and 3 give 2.
        For m = 1 To lNodeNumber
            drLoop = DataTables("备忘录").Find("节点编号 = " & m & "")
            If drLoop Is Nothing Then
                Exit For
            End If
        Next
        If m = lNodeNumber Then
            m = m + 1
        End If

        Return m

    End Function
#End Region


#Region "//<<NAME_Start>>AGJ7tqTZ6nhEWkcdk: 卸载连接下的所有表"
    ' Args(0): System.String 
    '返回值必须是Object类型
    Function AGJ7tqTZ6nhEWkcdk(ByVal Args As Object()) As Object
        '卸载整个数据库时，调用此函数卸载所有表。

        Dim connNameA As String = Args(0)
        ' Args(0) is a connection name, and the names of the tables on it are gathered into one
        ' string separated by |. For example, tables A and B give "|A|B", which is trimmed to
        ' "A|B" before Unload.
        Dim strTableName As String = ""
        For Each dTable As DataTable In DataTables
            If dTable.ConnectionName = connNameA Then
                strTableName = strTableName & "|" & dTable.Name  '将要卸载的数据库下所有表名连接成一个字符串
            End If
        Next

        '去掉首尾的 | 
        strTableName = strTableName.Trim("|"c)
        MessageBox.Show(strTableName)
        DataTables.Unload(strTableName)        '卸载所有表
        Connections.Delete(connNameA)          '删除对应的连接
    End Function
#End Region


#Region "//<<NAME_Start>>AHRo569TMexD3DOVC: 设置状态栏"
    '返回值必须是Object类型
    Function AHRo569TMexD3DOVC(ByVal Args As Object()) As Object

        '状态栏上的显示的时间和日期计算
        Dim timeNow As System.DateTime = System.DateTime.Now
        ' Message3 shows the current date and time followed by the weekday name from the dddd
        ' pattern, which follows the current culture.
        Dim dateNow As System.DateTime = System.DateTime.Today

        RibbonMenu.StatusBar.Message3 = Format(timeNow, "yyyy年MM月dd日 HH:mm:ss") & " " & Format(dateNow, "dddd")

    End Function
#End Region


#Region "//<<NAME_Start>>AyBKQsaHA7TzdsKDQ: 日志处理函数"
    ' Args(0): System.Int32 
    ' Args(1): System.String 
    ' Args(2): System.String 
    '返回值必须是Object类型
    Function AyBKQsaHA7TzdsKDQ(ByVal Args As Object()) As Object

        ' Args(0) is the level from 0 to 4, Args(1) the calling function's name and Args(2) the
        ' message. Each day gets its own yyyyMMdd.txt file in the Log folder under ProjectPath,
        ' and every call appends one line.
        Dim iLevel As Integer = Args(0)
        Dim sFuncName As String = Args(1)
        Dim sContent As String = Args(2)
        Dim sLevel As String             '日志级别
        Dim sName As String              '函数名称
        Dim sTempSpace As String         '日志格式
        Dim sDate As String = Format(DateTime.Today, "yyyyMMdd")
        Dim sLogName As String = ProjectPath & "Log\" & sDate & ".txt"
        ' HH gives a 24-hour hour.
        Dim sLogTime As String = "[" & Format(DateTime.Now, "yyyy年MM月dd日 HH:mm:ss") & "]"

        Select Case iLevel
            Case 0
                sLevel = " [提示信息] "
            Case 1
                sLevel = " [一般告警] "
            Case 2
                sLevel = " [严重告警] "
            Case 3
                sLevel = " [一般错误] "
            Case 4
                sLevel = " [严重错误] "
        End Select
        ' The name is padded with spaces to 20 characters, and Math.Max keeps the count at zero
        ' for longer names, which are written in full; for example, "Init" gets 16 spaces.
        sTempSpace = New String(" "c, Math.Max(0, 20 - sFuncName.Length))
        sName = "  " & "[" & sFuncName & sTempSpace & "] "
        ' The line is built from five appends in order: time, level, padded name, content, and a
        ' CRLF written with ASCII encoding; each append passes True so nothing is overwritten.
        FileSys.WriteAllText(sLogName, sLogTime, True)
        FileSys.WriteAllText(sLogName, sLevel, True)
        FileSys.WriteAllText(sLogName, sName, True)
        FileSys.WriteAllText(sLogName, sContent, True)
        FileSys.WriteAllText(sLogName, vbCrLf, True, System.Text.Encoding.ASCII)

    End Function
#End Region


#Region "//<<NAME_Start>>递归查找父节点: 递归查找父节点"
    ' Args(0): System.Int32 
    '返回值必须是Object类型
    Function 递归查找父节点(ByVal Args As Object()) As Object
        '取得节点及其所有上级节点的编号,从根节点开始依次放入 CurrentAddrNodeIDSet
        Dim lNodeID As Integer = Args(0)
        ' CurrentAddrNodeIDSet receives the path root first, while CurrentAddrNodeID and
        ' CurrentAddrNodeType end up describing the node of the outermost call, because that call
        ' sets them last.
        Dim rowNode As DataRow

        '只有一个参数时为首次调用,清空上次的结果;递归调用时带第二个参数
        If Args.Length < 2 Then
            CurrentAddrNodeIDSet.Clear()
        End If
        ' A missing row ends the walk with False; in a nested call, the outer calls still add
        ' their own numbers afterwards.
        rowNode = DataTables("通讯录").Find("[节点编号] = " & lNodeID)
        If rowNode Is Nothing Then Return False

        '先查找父节点,根节点的父节点编号为0
        If rowNode.Item("父节点编号") > 0 Then
            ' The parent is handled before this node is added, which puts the list in root-to-node
            ' order. For node 7 under 3, whose parent is 0, the call for 7 recurses into 3, 3 adds
            ' itself, then 7 is added, giving [3, 7] with CurrentAddrNodeID set to 7.
            Functions.Execute("递归查找父节点", rowNode.Item("父节点编号"), True)
        End If
        CurrentAddrNodeIDSet.Add(lNodeID)
        CurrentAddrNodeID = lNodeID
        CurrentAddrNodeType = rowNode.Item("节点类型")
        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>展开通讯录节点: 展开通讯录节点"
    '返回值必须是Object类型
    Function 展开通讯录节点(ByVal Args As Object()) As Object
        '按 CurrentAddrNodeIDSet 中的节点编号,从根节点开始逐层展开通讯录树,并选中最后一个节点
        Dim objTreeView As TreeView = Forms("系统导航窗口").Controls("通讯录树")
        ' This function needs CurrentAddrNodeIDSet filled root first by the parent search; each ID
        ' is looked up across the whole tree by node Name.
        Dim objTreeNode As TreeNode = Nothing
        Dim objNodeLoop As TreeNode
        Dim m As Integer

        For m = 0 To CurrentAddrNodeIDSet.Count - 1
            objTreeNode = Nothing
            For Each objNodeLoop In objTreeView.AllNodes
                If objNodeLoop.Name = CStr(CurrentAddrNodeIDSet(m)) Then
                    objTreeNode = objNodeLoop
                    Exit For
                End If
            Next
            '树中没有该节点(上级节点的子节点尚未建立)
            If objTreeNode Is Nothing Then Return False

            '上级节点:子节点尚未建立时先建立,再展开
            If m < CurrentAddrNodeIDSet.Count - 1 Then
                ' Each node on the path except the last gets its children built when it has none
                ' and is then expanded, so the next ID can be found; the last node is selected but
                ' left collapsed. For [3, 7], node 3 is filled and expanded, then 7 is found and
                ' selected.
                If objTreeNode.Nodes.Count = 0 Then
                    Functions.Execute("建立子类节点函数", CurrentAddrNodeIDSet(m), objTreeNode)
                End If
                objTreeNode.Expand()
            End If
        Next
        If objTreeNode Is Nothing Then Return False

        ' The selected node is also stored in the shared CurrentAddrNode.
        objTreeView.SelectedNode = objTreeNode
        CurrentAddrNode = objTreeNode
        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>递归查找备忘录父节点: 递归查找备忘录父节点"
    ' Args(0): System.Int32 
    '返回值必须是Object类型
    Function 递归查找备忘录父节点(ByVal Args As Object()) As Object
        '从给定节点开始逐级向上查找父节点,节点编号依次插到CurrentMemoNodeIDSet的最前面
        Dim lNodeID As Integer = Args(0)
        Dim rowInfo As DataRow = DataTables("备忘录").Find("节点编号 = " & lNodeID)
        ' The search stops at an ID without a row: the root's parent. The set then holds the path from the root
        ' down to the node; 展开备忘录节点 follows it and empties it.
        If rowInfo Is Nothing Then Return False
        ' Each call puts its number first and then moves to the parent, so the set ends root
        ' first. For node 7 under 3, whose parent is 0, 7 is inserted, then 3 goes before it, and
        ' the lookup of 0 finds no row, leaving [3, 7]. The set is not cleared here.
        CurrentMemoNodeIDSet.Insert(0, lNodeID)
        If rowInfo.IsNull("父节点编号") = False Then
            Functions.Execute("递归查找备忘录父节点", rowInfo.Item("父节点编号"))
        End If
        Return True

    End Function
#End Region


#Region "//<<NAME_Start>>展开备忘录节点: 展开备忘录节点"
    '返回值必须是Object类型
    Function 展开备忘录节点(ByVal Args As Object()) As Object
        '按CurrentMemoNodeIDSet中的路径,从根节点开始逐级展开备忘录树,选中路径上的最后一个节点
        Dim objTreeNode As TreeNode = Nothing
        Dim bResult As Boolean = False

        ' When the navigation form is closed nothing is expanded, yet the set is still cleared
        ' below and False is returned.
        If Forms("系统导航窗口").Opened Then
            Dim objTreeView As TreeView = Forms("系统导航窗口").Controls("备忘录树")
            Dim objNodes As TreeNodes = objTreeView.Nodes
            For Each lNodeID As Integer In CurrentMemoNodeIDSet
                Dim objFound As TreeNode = Nothing
                ' Unlike the 通讯录 version, each ID is searched only among the children of the
                ' previous match, starting at the top-level nodes. The walk stops at the first ID
                ' not found and keeps the deepest node reached.
                For Each objNode As TreeNode In objNodes
                    If objNode.Name = CStr(lNodeID) Then
                        objFound = objNode
                        Exit For
                    End If
                Next
                If objFound Is Nothing Then Exit For
                objTreeNode = objFound
                ' Expanding a folder loads its children (BeforeExpand of 备忘录树) before the next level is searched.
                objTreeNode.Expand()
                objNodes = objTreeNode.Nodes
            Next

            If Not objTreeNode Is Nothing Then
                objTreeView.SelectedNode = objTreeNode
                CurrentMemoNode = objTreeNode
                CurrentMemoNodeID = objTreeNode.Name
                ' The node Name is the 节点编号 as text; it sets CurrentMemoNodeID and is used to find
                ' the row whose 节点类型 goes into CurrentMemoNodeType.
                CurrentMemoNodeType = DataTables("备忘录").Find("节点编号 = " & objTreeNode.Name).Item("节点类型")
                bResult = True
            End If
        End If

        '路径用完后清空,下一次查找重新开始
        CurrentMemoNodeIDSet.Clear()
        Return bResult

    End Function
#End Region


End Module
