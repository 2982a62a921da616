' Event handlers for several Foxtable forms: they fill a currency drop-down, switch the
' family-member and income/expense-type screens between view and edit modes, and save pending
' changes in settings tables. They also load the company-information table, embed a test form
' inside a tab page, export the data-source table to Excel and let the user pick an Access
' database file. The edit and view handlers work in pairs on the same state: the table's AllowEdit
' flag, which input boxes are enabled and which buttons are visible. Option Compare Text makes
' string comparisons here case-insensitive, which includes the tab-title search.
Option Compare Text
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Foxtable
Imports System.Math
Imports System.Diagnostics
Imports Foxtable.Print
Imports System.Drawing.Printing
Imports Gt = Foxtable.OO_00oOO

Partial Public Module UserCode

    Public Sub APJ4nyGJwlwtYlPBt(ByVal e As Foxtable.ControlEventArgs )
        ' Builds the drop-down entries from the 货币名称 column of 货币类型 with an empty filter, sorted
        ' by _SortKey.
        e.Sender.ComboList = Gt.DataTables("货币类型").SQLGetComboListString("货币名称","","_SortKey")
      
    End Sub

    Public Sub AlHcb8cGkEeQJhpXA(ByVal e As Foxtable.ControlEventArgs )
        Dim s As String
        s = "家庭成员"
        
        ' Cancel for the family-member screen: unsaved edits are thrown away first, then the
        ' controls go back to the state that the edit handler ATMjXyjeQgLjRBiYy reverses.
        Gt.DataTables(s).RejectChanges
        e.Form.Controls("Btn_增加").Visible = true
        e.Form.Controls("Btn_修改").Visible = true
        e.Form.Controls("Btn_删除").Visible = true
      e.Form.Controls("Btn_确定").Visible = False
        e.Form.Controls("Btn_取消").Visible = false
        e.Form.Controls("Txt_家庭成员").Enabled=false
        e.Form.Controls("Txt_备注").Enabled=False
      e.Form.Controls("Comb_性别").Enabled=False
        e.Form.Controls("DatePk_生日").Enabled = False
        ' The grid is locked again and re-enabled so that browsing is the only action left until
        ' 增加 or 修改 is pressed.
        Gt.Tables(s).AllowEdit =false
        e.Form.Controls("Tbl_家庭成员").Enabled=true
      e.Form.Controls("Tbl_家庭成员").Select
      
    
    End Sub

    Public Sub AEddpShdpX8CWcdvh(ByVal e As Foxtable.ControlEventArgs )
        Dim s1, s2 As string
        s1="表列宽设置_Tbl_显示"
        s2="表列宽设置_Tbl_隐藏"    
        ' Each table is saved only when it holds pending changes, so an unchanged table causes no
        ' write.
        if Gt.Tables(s1).DataTable.Haschanges= true Then
            Gt.Tables(s1).DataTable.Save
        End If
        if Gt.Tables(s2).DataTable.Haschanges= true Then
            Gt.Tables(s2).DataTable.Save
        End If
    End Sub

    Public Sub Ah9NAigTDg2wKgp2Q(ByVal e As Foxtable.FormEventArgs )
      '公司信息
      Dim s As String
      s = "公司信息"
      ' The table is loaded only on the first open; its load filter is cleared so every row is
      ' fetched, and it is moved to the connection named in the AppDBConnectName variable.
      If Not Gt.DataTables.Contains(s) then
        Gt.DataTables.Load (s)
        Gt.DataTables(s).LoadFilter = ""
        Gt.DataTables(s).ChangeConnection(CStr(Gt.Vars.Var("AppDBConnectName")))
      End If
      ' The formats and read-only columns are applied on every open, including when the table was
      ' already loaded.
      Gt.DataTables(s).DataCols("创建日期").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        Gt.DataTables(s).DataCols("更新日期").SetFormat("yyyy年MM月dd日 HH:mm:ss")
        Gt.Tables(s).Cols("创建日期").AllowEdit=False
        Gt.Tables(s).Cols("更新日期").AllowEdit=False
    End Sub

    Public Sub Acd6zVC0nUtxfa9UO(ByVal e As Foxtable.ControlEventArgs )
        Dim s as string
        Dim lv As Foxtable.WinForm.ListView
        s = "收入支出类型"
        ' Dropping pending edits before disabling the inputs means a half-entered type is never
        ' kept after cancel.
        Gt.DataTables(s).RejectChanges
        Gt.Tables(s).AllowEdit=False
        e.Form.Controls("Txt_收入支出类型").Enabled = False
        e.Form.Controls("Comb_基本收支类型").Enabled = False
        e.Form.Controls("Txt_备注").Enabled = False
        e.Form.Controls("Btn_确定").Visible = false
      e.Form.Controls("Btn_取消").Visible=false
      e.Form.Controls("Btn_增加").Visible=True
      e.Form.Controls("Btn_删除").Visible=True
      e.Form.Controls("Btn_修改").Visible=true
      lv=e.Form.Controls("LstView_收入支出类型")
      lv.Enabled=True
    End Sub

    Public Sub AL6NUfuqeK3kYnvPa(ByVal e As Foxtable.ControlEventArgs )
        Dim s as String
        Dim i as Integer
        Dim bPanel As Foxtable.WinForm.Panel
        Dim tps As Foxtable.WinForm.TabPage
        dim t as Foxtable.WinForm.TabControl
        s="系统测试"
        dim ns as String
        ns="测试窗口"
        ' If a tab with this title already exists it is selected and the handler exits, so
        ' repeated clicks never create duplicate tabs or panels.
        For i = 0 To e.Form.Controls("Tab_功能页面").TabPages.Count-1
            If e.Form.Controls("Tab_功能页面").TabPages(i).Text = ns Then
                e.Form.Controls("Tab_功能页面").SelectedIndex = i
                Exit Sub
            End If
        Next
        t = e.Form.Controls("Tab_功能页面")
        ' The new page uses ns as both its key and its caption, which is why it can be looked up
        ' by ns on the next line.
        tps = t.TabPages.Add (ns,ns)
        tps.Image = Gt.GetImage("ProjectType_16.png")
        bPanel = e.Form.CreateControl("BasePanell", ControlTypeEnum.Panel)
        t.TabPages(ns).AddControl(bPanel)
        bPanel.Dock  = DockStyle.Fill
        ' Pages are appended at the end, so the last index is the page just created.
        t.SelectedIndex = t.TabPages.Count - 1
      Gt.Forms(ns).Open (-1000, -1500) '在界面外打开窗体，防止看到窗体从左上角跳入的效果
        ' A form must stop being top-level before it can be added as a child control of the panel.
        Gt.Forms(ns).BaseForm.TopLevel = False
        Gt.Forms(ns).BaseForm.FormBorderStyle  = FormBorderStyle.None
        Gt.Forms(ns).BaseForm.Dock  = DockStyle.Fill
        If Gt.Forms(ns).Opened Then '把打开的窗体加到Panel中，并停靠,使用具体窗体类的Dock属性就可以弹出窗体对话，造成界面上显示两个窗体图标
            ' The panel is emptied first so that it only ever holds this one form.
            bPanel.BaseControl.Controls.Clear ()
            bPanel.BaseControl.Controls.Add(Gt.Forms(ns).BaseForm)
        End If
    End Sub

    Public Sub AjabuilLxqoxJMUWD(ByVal e As Foxtable.ControlEventArgs )
        Dim s As String
        s= "数据库信息表"
        With Gt.Tables(s).PrintInfo
            .Title = "数据源设置信息"
            .SubTitle = "导出时间:" & Format(DateTime.Now,"yyyy年MM月dd日 HH:mm:ss")
            .PageFooter = "第[PageNo]页,共[PageCount]页"
            .PageFooterLine = True
            .LandScape = True
            .PaperKind = PaperKind.A4
            ' With landscape A4 and FitIntoPage, wide tables are scaled to the page width when
            ' printed.
            .FitIntoPage = True
        End With
        Dim saveFile As SaveFileDialog = New SaveFileDialog()
        saveFile.Filter = "Excel 97-2003文件(*.xls)|*.xls|Excel 2007文件(*.xlsx)|*.xlsx"
        ' Nothing is exported when the dialog is cancelled.
        If saveFile.ShowDialog() = DialogResult.OK Then '出现文件对话框,如果
            Dim f As SaveExcelFlags
            f = New SaveExcelFlags()
            f.RowNumber = True '导出行标题的行号
            f.CellStyle = True
            f.VisibleOnly = False '导出所有行，包括不可见的行
            ' The worksheet is named 数据源设置信息, and the flags include hidden rows and row numbers.
            Gt.Tables(s).SaveExcel(saveFile.FileName,"数据源设置信息" ,f)
            Dim p As Foxtable.Process
            p = New Foxtable.Process()
            p.File = saveFile.FileName '设置启动文件
            ' The saved workbook is opened with whatever program is associated with its extension.
            p.Start() '打开文件
        End If
    End Sub

    Public Sub ATMjXyjeQgLjRBiYy(ByVal e As Foxtable.ControlEventArgs )
        Dim s As String
        s= "家庭成员"
        ' With no current row there is nothing to edit, so the screen stays in view mode.
        If Gt.Tables(s).Current is nothing Then return
        Gt.Tables(s).AllowEdit =  True
        ' The grid is disabled during editing so the current row cannot change until 确定 or 取消 is
        ' pressed.
        e.Form.Controls("Tbl_家庭成员").Enabled=False
        e.Form.Controls("Txt_家庭成员").Enabled=true
        e.Form.Controls("Txt_备注").Enabled=true
      e.Form.Controls("Comb_性别").Enabled=true
        e.Form.Controls("DatePk_生日").Enabled = True
        e.Form.Controls("Btn_确定").Visible = true
      e.Form.Controls("Btn_取消").Visible=true
        e.Form.Controls("Btn_增加").Visible=false
        e.Form.Controls("Btn_删除").Visible=false
      e.Form.Controls("Btn_修改").Visible=false
        Gt.Vars.Var("g_EditFlag") = 2 '编辑操作时，把该标志位赋值为2
        e.Form.Controls("Txt_家庭成员").Select
    End Sub

    Public Sub ARpEi8tjzAr76WDJ1(ByVal e As Foxtable.ControlEventArgs )
        If Gt.DataTables("词典").HasChanges Then
            Gt.DataTables("词典").Save
        End If
    End Sub

    Public Sub AhgKOIypmkcCv2Sgp(ByVal e As Foxtable.ControlEventArgs )
        Dim b1,b2,b3,b4,b5,b6 As Foxtable.WinForm.Button

        ' The six save and cancel buttons are looked up by name; a missing name would make the
        ' cast fail.
        b1 = e.Form.Controls("保存")
        b2 = e.Form.Controls("取消")
        b3 = e.Form.Controls("备忘录保存")
        b4 = e.Form.Controls("备忘录取消")
        b5 = e.Form.Controls("附加信息保存")
        b6 = e.Form.Controls("附件信息取消")
        b1.Enabled=true
        b2.Enabled=true
        b3.Enabled=true
        b4.Enabled=true
        b5.Enabled=true
        b6.Enabled=true
    End Sub

    Public Sub A4sPHCHumuTEg4aV0(ByVal e As Foxtable.ControlEventArgs )
    End Sub

    Public Sub AlU4sU2MM0tOnNdxH(ByVal e As Foxtable.ControlEventArgs )
        Dim T1 As Foxtable.WinForm.TextBox
        Dim T2 As Foxtable.WinForm.TextBox
      T1=e.Form.Controls("Txt_数据源名称")
        Dim Dig As New OpenFileDialog()
        Dig.Filter = "Access文件|*.mdb" 'Set the Filter
        ' The chosen .mdb path is written into Txt_数据库名 only on OK, and cancelling leaves the box
        ' unchanged.
        If Dig.ShowDialog() = DialogResult.OK Then
            T2 =e.Form.Controls("Txt_数据库名")
            T2.Value = Dig.FileName 
        End If
    End Sub

End Module
