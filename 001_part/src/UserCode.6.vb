' Foxtable event handlers for several forms. They pick an import file or a backup folder, put the
' 往来关系 and 货币类型 forms into add or edit mode, discard edits, and set up layouts, combo lists and
' grid styles when a form opens. The add and edit handlers hide Btn_增加, Btn_修改 and Btn_删除, show
' Btn_确定 and Btn_取消, disable the main grid and unlock the detail inputs. They record the mode in
' the shared Vars("g_EditFlag"): 1 after adding a row and 2 when editing the current row. The 流水账
' cancel handler resets the flag to 0. Some handlers only forward to another button through
' PerformClick, so that button's own click logic runs.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

	Public Sub Apk2ECCAMBVaCW3Pv(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
			
	Dim Frm As Foxtable.WinForm.Form = e.Form

	Dim fDialog = New OpenFileDialog '打开文件选择对话框，并创建一个实例

	' Filter index 1 is selected by default, so the .xls pattern is shown until the user switches
	' to .xlsx.
	fDialog.Filter = "Excel 97-2003文件(*.xls)|*.xls|Excel 2007文件(*.xlsx)|*.xlsx" '文件选择框过滤器中要显示的文本，以竖线分隔文本和筛选器模式

	If fDialog.ShowDialog = Windows.Forms.DialogResult.OK Then '显示对话框

		Frm.Controls("Txt_导入文件").Text=fDialog.FileName '获取选择的文件名,赋值到表单
					
		' Clearing Comb_表单 and the TblImport rows removes anything left over from the previously
		' chosen file, and focus then moves to Comb_表单 for the next choice; on Cancel nothing here
		' changes.
		Frm.Controls("Comb_表单").Text="" '表单设置为空，提示重新选择表单

		Frm.Controls("TblImport").Table.DataTable.DataRows.Clear() '隐藏表中内容物重现时统一清空面板
		
		Frm.Controls("Comb_表单").Select()
		
	End If

	' This only drops the local reference; the form itself stays open.
	Frm=Nothing
			
	End Sub

	Public Sub AW1M033beug45gjea(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		'取消对流水账表的编辑
		Dim strTableName As String
		strTableName="流水账"
		' 流水账 and 账户名称 are each rolled back only when they have pending changes, so with nothing
		' edited the handler just locks editing and closes.
		If Tables(strTableName).DataTable.HasChanges Then
            Tables(strTableName).DataTable.RejectChanges()
        end if
		If Tables("账户名称").DataTable.HasChanges Then
            Tables("账户名称").DataTable.RejectChanges()
        end if
		
		' Editing is locked and g_EditFlag reset to 0 before closing, so code reading the flag
		' afterwards sees no edit in progress.
		Tables(strTableName).AllowEdit=False
		Vars("g_EditFlag")=0
		e.Form.Close()
	End Sub

	Public Sub AAvSm2TZr3g2YD0UD(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		Dim Txt_数据库备份目录 As Foxtable.WinForm.TextBox,FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
		Txt_数据库备份目录 = e.Form.Controls("Txt_数据库备份目录")
        FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        FolderBrowserDialog1.Description = "设置数据库文件备份缺省目录"
        ' Seeding SelectedPath with the current text box value opens the browser at the existing
        ' folder; on Cancel the text box keeps its old value.
        FolderBrowserDialog1.SelectedPath = Txt_数据库备份目录.Value
        If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Txt_数据库备份目录.Value = FolderBrowserDialog1.SelectedPath
        end if
	End Sub

	Public Sub ADqZe3TpFVUquebo2(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		Forms("软件注册窗口").Open()
	End Sub

	Public Sub AsG89ZjsEMJRaI6Xl(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		Dim strTableName As String
		Dim Frm As Foxtable.WinForm.Form = e.Form
		
		strTableName="往来关系"
		' With no current row there is nothing to edit, so the form stays in browse mode and
		' g_EditFlag is left unchanged.
		if Tables(strTableName).Current is Nothing Then
			Exit Sub
		End If
		Tables(strTableName).AllowEdit = True

		Frm.Controls("Tbl_往来关系").Enabled = False   '锁住主表格
		Frm.Controls("Txt_关系名").Enabled =True       '解锁关系名文本框
		Frm.Controls("Comb_关系").Enabled =True       '解锁关系组合框
		Frm.Controls("Txt_手机").Enabled =True       '解锁手机文本框
		Frm.Controls("Txt_电话").Enabled =True       '解锁电话文本框

		Frm.Controls("Txt_传真").Enabled =True       '解锁传真文本框
		Frm.Controls("Txt_邮件").Enabled =True       '解锁邮件文本框
		Frm.Controls("Txt_地址").Enabled =True       '解锁地址文本框

		Frm.Controls("Btn_确定").Visible =True   
		Frm.Controls("Btn_取消").Visible =True   

		Frm.Controls("Btn_增加").Visible =False    
		Frm.Controls("Btn_删除").Visible =False    
		Frm.Controls("Btn_修改").Visible =False    
		' 2 marks editing of an existing row, as opposed to 1 set by the add handlers.
		Vars("g_EditFlag") = 2
		
		Frm.Controls("Txt_关系名").Select
		
	end sub

	Public Sub AmwYC8UwoAWK0ki0N(ByVal e As Foxtable.ControlKeyEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		'处理关系组合框打开，自动选择第一个.
		If e.KeyCode = System.Windows.Forms.Keys.Down  Then
			e.Sender.OpenDropDown()
			If e.Sender.Items.Count > 0 Then
				e.Sender.SelectedIndex = 0  
			End If
		End If
	end Sub

	Public Sub Al7UZZpJvePariRfo(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		e.Form.Close()
		' The form is closed first, then the whole project exits.
		syscmd.Project.Exit() '默认鼠标单击事件，关闭软件
	End Sub


    Public Sub AIEO3mSHEcC3k90U0(ByVal e As Foxtable.ControlEventArgs)
    '在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
        e.Form.Close()
    End Sub

	Public Sub A31AWuMaZ4F7kL9Yq(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		Dim btn As Foxtable.WinForm.Button
		
		' Delegates to the form's 取消 button so its click handler does the work; the form must
		' contain a control with that name.
		btn = e.Form.Controls("取消")
	    btn.PerformClick() 
	end Sub

	Public Sub AW9WlFoGy4XqkhqBG(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
        DataTables("数据库信息表").Save()
        e.Form.Close()
	End Sub

	Public Sub ApD2b85zQZTOXp227(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		Dim strTableName As String
		Dim row As Foxtable.Row
		Dim Frm As Foxtable.WinForm.Form = e.Form
		
		strTableName="往来关系"

		Tables(strTableName).AllowEdit=True  '修改主窗体表格可修改状态
		
		' AddNew appends the row that the unlocked inputs below will fill; its 创建时间 is stamped
		' after the inputs are cleared.
		row=Tables(strTableName).AddNew()   
		
		Frm.Controls("Btn_增加").Visible =False    '全局隐藏
		Frm.Controls("Btn_修改").Visible =False  
		Frm.Controls("Btn_删除").Visible =False  

		Frm.Controls("Btn_确定").Visible =True  
		Frm.Controls("Btn_取消").Visible =True   
			
		Frm.Controls("Txt_关系名").Enabled =True       '解锁关系名文本框
		Frm.Controls("Comb_关系").Enabled =True       '解锁关系组合框
		Frm.Controls("Txt_手机").Enabled =True       '解锁手机文本框
		Frm.Controls("Txt_电话").Enabled =True       '解锁电话文本框

		Frm.Controls("Txt_传真").Enabled =True       '解锁传真文本框
		Frm.Controls("Txt_邮件").Enabled =True       '解锁邮件文本框
		Frm.Controls("Txt_地址").Enabled =True       '解锁地址文本框
			
		'值赋值为空
		Frm.Controls("Txt_关系名").Value=""
		Frm.Controls("Comb_关系").Value=""
		Frm.Controls("Txt_手机").Value=""
		Frm.Controls("Txt_电话").Value=""
		Frm.Controls("Txt_传真").Value=""
		Frm.Controls("Txt_邮件").Value=""
		Frm.Controls("Txt_地址").Value=""

		Frm.Controls("Tbl_往来关系").Enabled =False   '锁住主表格
		row.Item("创建时间") = System.DateTime.Now 

		' 1 marks add mode for the confirm and cancel handlers that read g_EditFlag.
		Vars("g_EditFlag") = 1
			
		Frm.Controls("Txt_关系名").Select
		
    end sub

	Public Sub AkNJM7tZunf50jYyl(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		Dim strTableName As String
		Dim row As Foxtable.Row
		Dim Frm As Foxtable.WinForm.Form = e.Form

		strTableName="货币类型"
		Tables(strTableName).AllowEdit=True
		' Painting is suspended while the row is added and the controls are reset; ResumeRedraw at
		' the end has to be reached for the grid to repaint.
		Tables(strTableName).StopRedraw()
		Frm.Controls("Tbl_货币类型").Enabled =False
		row=Tables(strTableName).AddNew()
		row.Item("创建时间")=System.DateTime.Now
			
		Frm.Controls("Btn_增加").Visible =False    '全局隐藏
		Frm.Controls("Btn_修改").Visible =False  
		Frm.Controls("Btn_删除").Visible =False
			
		Frm.Controls("Btn_确定").Visible =True  
		Frm.Controls("Btn_取消").Visible =True 
			
		Frm.Controls("Txt_货币名称").Enabled =True       '解锁货币名称文本框
		Frm.Controls("Txt_货币代码").Enabled =True       '解锁货币代码文本框
		Frm.Controls("Txt_汇率").Enabled =True       '解锁汇率文本框
			
		Frm.Controls("Txt_货币名称").Text=""  
		Frm.Controls("Txt_货币代码").Text=""
		Frm.Controls("Txt_汇率").Text=""
		' Txt_更新时间 is cleared but not unlocked, so it stays empty and read-only during the add.
		Frm.Controls("Txt_更新时间").Text=""  

		Frm.Controls("Txt_货币名称").Select
			
		Vars("g_EditFlag") = 1
		Tables(strTableName).ResumeRedraw()
	end sub

	Public Sub ApxVNiCWkSQkZVyvq(ByVal e As Foxtable.FormEventArgs)
	'在此处添加事件代码。双击鼠标处理窗口打开事件
		e.Form.Controls("SplitWin1").SplitterDistance=60
		e.Form.Controls("SplitWin3").SplitterDistance=342
		e.Form.Controls("SplitWin4").SplitterDistance=342
		e.Form.Controls("SplitWin5").SplitterDistance=342
		e.Form.Controls("SplitWin6").SplitterDistance=342
		e.Form.Controls("SplitWin7").SplitterDistance=342
	
		e.Form.Controls("SplitWin10").SplitterDistance=500
		e.Form.Controls("SplitWin11").SplitterDistance=400
		e.Form.Controls("SplitWin12").SplitterDistance=400
		e.Form.Controls("SplitWin13").SplitterDistance=400

		'取得年份组合框
		Dim Combo As Foxtable.WinForm.ComboBox
		Combo = e.Form.Controls("Comb_年份")
		Combo.Items.Clear()
		Dim tempDate As Date = Date.Today  '当前日期
		Dim NowYear As Integer =  tempDate.Year()  '现在的年
		Dim I As Integer  
		' For a current year N the list holds N-5 through N+3 as strings, nine entries in all, and
		' the current year is then selected.
		For I = NowYear- 5 To NowYear + 3   '向前5年，向后3年
			Combo.Items.Add(CStr(I))
		Next
		Combo.Value = NowYear  '组合框选择为当年
			
		'设置背景白色
		Dim Tbl As Foxtable.Table
		Dim MyGrid As C1.Win.C1FlexGrid.C1FlexGrid '表格的C1FlexGrid对象
		Tbl=e.Form.Controls("Tbl_年基本汇总").Table
		MyGrid = tbl.Grid
    	' Both the grid body and its empty area are set to white, so the space below the last row
    	' matches; the same pair of settings repeats for each summary grid.
    	MyGrid.BackColor = Color.White
    	MyGrid.Styles.EmptyArea.BackColor = Color.White
		
		Tbl=e.Form.Controls("Tbl_年汇总").Table
		MyGrid = tbl.Grid
    	MyGrid.BackColor = Color.White
    	MyGrid.Styles.EmptyArea.BackColor = Color.White
			
		Tbl=e.Form.Controls("Tbl_Count").Table
		MyGrid = tbl.Grid
    	MyGrid.BackColor = Color.White
    	MyGrid.Styles.EmptyArea.BackColor = Color.White
			
		Tbl=e.Form.Controls("Tbl_CountBaseType").Table
		MyGrid = tbl.Grid
    	MyGrid.BackColor = Color.White
    	MyGrid.Styles.EmptyArea.BackColor = Color.White
			
		Tbl=e.Form.Controls("Tbl_CountType").Table
		MyGrid = tbl.Grid
    	MyGrid.BackColor = Color.White
    	MyGrid.Styles.EmptyArea.BackColor = Color.White

	end Sub

	Public Sub A7Di6K0fcINIAgkv1(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件
		'保存返回
		Dim btn As Foxtable.WinForm.Button
		
		btn = e.Form.Controls("保存")
	    btn.PerformClick()
	end Sub

	Public Sub AY5WVUlqOhN9XPsId(ByVal e As Foxtable.FormEventArgs)
	'在此处添加事件代码。双击鼠标处理窗口打开事件
		Dim Tabs As Foxtable.WinForm.TabControl ,dockTab As C1.Win.C1Command.C1DockingTab
		Dim strTableName As String    
		Dim Combo As Foxtable.WinForm.ComboBox  

		Tabs = e.Form.Controls("备忘录搜索页面集合")

		dockTab = Tabs.BaseControl
	    dockTab = nothing
	    
		'初始化搜索选项
		
		strTableName = "表列宽设置"
	    ' 表列宽设置 is loaded only when it is not already present, with an empty LoadFilter so all its
	    ' rows are fetched.
	    If Not DataTables.Contains(strTableName) then     
	    	DataTables.Load(strTableName)
			DataTables(strTableName).LoadFilter = ""
	        DataTables(strTableName).Load(True)
       	End If

		Combo = e.Form.Controls("搜索字段组合框")
	    ' Lists 列标题 values from rows whose 表名称 is 备忘录, sorted by _Identify; 所有字段 is then inserted
	    ' at index 0 and selected, so a search starts across every field.
	    Combo.ComboList = DataTables("表列宽设置").GetComboListString("列标题","[表名称]='备忘录'", "_Identify")
		Combo.Items.Insert(0,"所有字段")
		Combo.SelectedIndex = 0
	
		' The result table is switched to the connection named in Vars("AppDBConnectName") before
		' it is styled.
		DataTables("备忘录搜索_搜索结果表").ChangeConnection(Vars("AppDBConnectName"))
		DataTables("备忘录搜索_搜索结果表").SysStyles("EmptyArea").BackColor = Color.White
		
		Functions.Execute("设置表格样式", "备忘录搜索_搜索结果表" )
		'设置节点类型列标题
	    With DataTables("备忘录搜索_搜索结果表")
	        .DataCols("节点类型").Caption = "〓"
	        ' BuildHeader is needed after changing the caption so the grid header shows the new
	        ' text.
	        .BuildHeader()
	    End With
		'增加行设置图片显示
		Dim ImageMap As Foxtable.ImageMap
	    ImageMap = New Foxtable.ImageMap()
	    ' A 节点类型 value of 0 shows MemoFolder_16.png and 1 shows MemoNote_16.png; other values have
	    ' no mapped image.
	    ImageMap.Add("0", "MemoFolder_16.png")
	    ImageMap.Add("1", "MemoNote_16.png")
	    Tables("备忘录搜索_搜索结果表").Cols("节点类型").ImageMap = ImageMap
					
		'最后一列自动填满表格
	    Tables("备忘录搜索_搜索结果表").ExtendLastCol = True
					
		Dim Txt As Foxtable.WinForm.TextBox
		Txt = e.Form.Controls("搜索内容文本框")  '取得搜索内容文本框
		Txt.Select() '默认选中文本框
			
    end sub

	Public Sub AOZpw8xyFRB4OWlA8(ByVal e As Foxtable.ControlEventArgs)
	'在此处添加事件代码。双击鼠标可在鼠标双击时载入事件

		Tables("公司信息").AddNew()   
		'设置为可修改
       	Tables("公司信息").Cols("创建日期").AllowEdit = True
       	' 创建日期 is unlocked only long enough to stamp the row just added, which AddNew made
       	' current, and is then locked again so users cannot edit it.
       	Tables("公司信息").Current.Item("创建日期") = Now
       	Tables("公司信息").Cols("创建日期").AllowEdit = False  
        Dim RecordGrid As Foxtable.WinForm.RecordGrid
        RecordGrid = e.Form.Controls("公司信息记录窗口")
        RecordGrid.Select()  '焦点赋到记录窗口
    end sub

End Module
