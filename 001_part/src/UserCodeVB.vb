' Event handlers for Foxtable forms: cascading address pickers, an account editor, company
' details, lunar dates, window sizing and chained report buttons. The address handlers fill a city
' combo box from the in-memory 行政区域 table, filtered by the province chosen in a sibling combo box.
' They then copy the matching postcode into a text box and into the current 通讯录 row. 行政区域 and 公司信息
' are loaded on first use, so handlers that skip this check expect another handler to have loaded
' them. Vars("g_EditFlag") is set to 1 before editing begins. Option Compare Text makes string
' comparisons here case-insensitive.
Option Compare Text
#Region "Imports"
Imports System.Windows.Forms
Imports system.IO


Imports C1.C1Excel
Imports Foxtable

Imports C1.C1Pdf
Imports Foxtable.Printing


#End Region

Partial Public Module UserCode
#Region "窗体代码"

#Region "新建账户"
    ''' <summary>
    ''' Rebuilds the company-address city list as the user types. Unlike the neighbouring handlers
    ''' it reads 行政区域 without the load check, so it expects that table to be loaded already.
    ''' </summary>
    Public Sub AxcodN9OYuUAaFYUj(e As Foxtable.ControlEventArgs)
        Dim Strsql As String
        Dim Stdt As String
        Dim Combprovince, Comb_In As Foxtable.WinForm.ComboBox
        Combprovince = e.Form.Controls("Comb_公司地址省")
        Comb_In = CType(e.Sender, Foxtable.WinForm.ComboBox)
        Dim ProValue As String = CStr(Combprovince.Value)
        ' With no province selected the current list is left as it is.
        If ProValue = "" Then
            Exit Sub
        Else
            Stdt = "行政区域"
            ' Empty text lists every 县市 of the province, which restores the full list after the
            ' user clears the box.
            If Comb_In.Text = "" Then
                Comb_In.Items.Clear()
                Comb_In.ComboList = DataTables(Stdt).GetComboListString("县市", "省 = " & "'" & ProValue & "'")
            Else
                ' The "中文字母判断" function decides whether the text is matched directly against 县市.
                ' Otherwise the text is turned into pinyin initials with GetPY and matched against
                ' 市拼音首字母. Typing 海 with province P gives "[县市] Like '%海%' And [省] = 'P'". Quotes
                ' in the typed text are doubled so the filter literal stays closed.
                If Functions.Execute("中文字母判断", Comb_In.Text) = True Then
                    Strsql = "[县市]  Like  '%" & Replace(Comb_In.Text, "'", "''") & "%' And [省] = '" & ProValue & "'"
                Else
                    Strsql = "[市拼音首字母]  Like  '%" & Replace(ChinesFunctions.GetPY(Comb_In.Text, True), "'", "''") & "%' And [省] = '" & ProValue & "'"
                End If
                ' Items are cleared before the new ComboList is assigned, so entries from the
                ' previous filter do not remain.
                Comb_In.Items.Clear()
                Comb_In.ComboList = DataTables(Stdt).GetComboListString("县市", Strsql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the company-address city list with every 县市 of the selected province. If 行政区域 is not
    ''' in memory, it is loaded and then reloaded with an empty LoadFilter, so all provinces are
    ''' available.
    ''' </summary>
    Public Sub A7K9CBtiej6pF3IWu(e As Foxtable.ControlEventArgs)
        Dim Combprovince, Comb_In As Foxtable.WinForm.ComboBox
        Combprovince = e.Form.Controls("Comb_公司地址省")
        Comb_In = CType(e.Sender, Foxtable.WinForm.ComboBox)
        Dim ProValue As String = CStr(Combprovince.Value)
        If ProValue = "" Then
            Exit Sub
        Else
            Comb_In.Items.Clear()
            If Not DataTables.Contains("行政区域") Then
                DataTables.Load("行政区域")
                DataTables("行政区域").LoadFilter = ""
                DataTables("行政区域").Load(True)
            End If
            Comb_In.ComboList = DataTables("行政区域").GetComboListString("县市", "省 = " & "'" & ProValue & "'")
        End If
    End Sub

    ''' <summary>
    ''' Finds the 行政区域 row whose 县市 equals the chosen city and uses its 邮编. The postcode is written
    ''' only while the text box value is Nothing, so a postcode the user already entered is kept.
    ''' </summary>
    Public Sub A85622nzcsjcjUIGn(e As Foxtable.ControlEventArgs)
        Dim Drd As Foxtable.DataRow
        Dim Textbox_postnumber As Foxtable.WinForm.TextBox
        Dim Comb_In As Foxtable.WinForm.ComboBox
        Comb_In = CType(e.Sender, Foxtable.WinForm.ComboBox)
        If Comb_In.Value = "" Then
            Exit Sub
        Else
            If Not DataTables.Contains("行政区域") Then
                DataTables.Load("行政区域")
                DataTables("行政区域").LoadFilter = ""
                DataTables("行政区域").Load(True)
            End If
            Drd = DataTables("行政区域").Find("县市 =" & "'" & Comb_In.Value & "'")
            If Not IsNothing(Drd) Then
                Textbox_postnumber = e.Form.Controls("Txt_公司邮政编码")
                If IsNothing(Textbox_postnumber.Value) Then
                    Textbox_postnumber.Value = Drd("邮编")
                    ' With no current 通讯录 row, only the text box is updated.
                    If Not IsNothing(Tables("通讯录").Current) Then
                        Tables("通讯录").Current("公司邮政编码") = Drd("邮编")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Down arrow opens the list and selects the first entry so the keyboard alone can pick a city.
    ''' An empty list is skipped because index 0 would not exist.
    ''' </summary>
    Public Sub AunesiTFpps7cyhvm(e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Down Then
            e.Sender.OpenDropDown
            If e.Sender.Items.Count > 0 Then e.Sender.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Same typing filter as the company-address version, keyed to Comb_家庭地址省 for the home address.
    ''' </summary>
    Public Sub AU6Njf3U7qcnwHvLK(e As Foxtable.ControlEventArgs)
        Dim Strsql As String
        Dim Stdt As String
        Dim Combprovince, Comb_In As Foxtable.WinForm.ComboBox
        Combprovince = e.Form.Controls("Comb_家庭地址省")
        Comb_In = CType(e.Sender, Foxtable.WinForm.ComboBox)
        Dim ProValue As String = CStr(Combprovince.Value)
        If ProValue = "" Then
            Exit Sub
        Else
            Stdt = "行政区域"
            If Comb_In.Text = "" Then
                Comb_In.Items.Clear()
                Comb_In.ComboList = DataTables(Stdt).GetComboListString("县市", "省 = " & "'" & ProValue & "'")
            Else
                If Functions.Execute("中文字母判断", Comb_In.Text) = True Then
                    Strsql = "[县市]  Like  '%" & Replace(Comb_In.Text, "'", "''") & "%' And [省] = '" & ProValue & "'"
                Else
                    Strsql = "[市拼音首字母]  Like  '%" & Replace(ChinesFunctions.GetPY(Comb_In.Text, True), "'", "''") & "%' And [省] = '" & ProValue & "'"
                End If
                Comb_In.Items.Clear()
                Comb_In.ComboList = DataTables(Stdt).GetComboListString("县市", Strsql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same full-list fill as the company-address version, for the home-address city box.
    ''' </summary>
    Public Sub Az5en1b5NF3g2NQHO(e As Foxtable.ControlEventArgs)
        Dim Combprovince, Comb_In As Foxtable.WinForm.ComboBox
        Combprovince = e.Form.Controls("Comb_家庭地址省")
        Comb_In = CType(e.Sender, Foxtable.WinForm.ComboBox)
        Dim ProValue As String = CStr(Combprovince.Value)
        If ProValue = "" Then
            Exit Sub
        Else
            Comb_In.Items.Clear()
            If Not DataTables.Contains("行政区域") Then
                DataTables.Load("行政区域")
                DataTables("行政区域").LoadFilter = ""
                DataTables("行政区域").Load(True)
            End If
            Comb_In.ComboList = DataTables("行政区域").GetComboListString("县市", "省 = " & "'" & ProValue & "'")
        End If
    End Sub

    ''' <summary>
    ''' Same postcode lookup as the company-address version, writing to Txt_家庭地址邮政编码 and 家庭地址邮政编码.
    ''' </summary>
    Public Sub AITUyMKg5jpYNpAr1(e As Foxtable.ControlEventArgs)
        Dim Drd As Foxtable.DataRow
        Dim Textbox_postnumber As Foxtable.WinForm.TextBox
        Dim Comb_In As Foxtable.WinForm.ComboBox
        Comb_In = CType(e.Sender, Foxtable.WinForm.ComboBox)
        If Comb_In.Value = "" Then
            Exit Sub
        Else
            If Not DataTables.Contains("行政区域") Then
                DataTables.Load("行政区域")
                DataTables("行政区域").LoadFilter = ""
                DataTables("行政区域").Load(True)
            End If
            Drd = DataTables("行政区域").Find("县市 =" & "'" & Comb_In.Value & "'")
            If Not IsNothing(Drd) Then
                Textbox_postnumber = e.Form.Controls("Txt_家庭地址邮政编码")
                If IsNothing(Textbox_postnumber.Value) Then
                    Textbox_postnumber.Value = Drd("邮编")
                    If Not IsNothing(Tables("通讯录").Current) Then
                        Tables("通讯录").Current("家庭地址邮政编码") = Drd("邮编")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Down-arrow opening for the home-address city box, same behaviour as the company-address one.
    ''' </summary>
    Public Sub AjapLbygvQ8RkzaSv(e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Down Then
            e.Sender.OpenDropDown
            If e.Sender.Items.Count > 0 Then e.Sender.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Before the form closes, unsaved 词典 edits are either saved or rejected, so memory and storage
    ''' match. The form closes either way.
    ''' </summary>
    Public Sub AACMHpwTq4CDoc0DR(e As Foxtable.ControlEventArgs)

        If DataTables("词典").HasChanges Then
            If MessageBox.Show("数据尚未保存,是否要保存?", "请确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                DataTables("词典").Save() '完成保存操作
            Else
                DataTables("词典").RejectChanges() '还原对数据所做的改动
            End If
        End If
        e.Form.Close()

    End Sub

    ''' <summary>
    ''' Switches the account form into add mode. The list view is disabled so the selection cannot
    ''' move while the new row is being filled. Editing is allowed and a row is appended. The inputs
    ''' are enabled and cleared, and only 确定/取消 stay visible. The row is stamped with 创建时间, and the
    ''' edit flag is set to 1.
    ''' </summary>
    Public Sub ALGYixE1yxVQ4KHCO(e As Foxtable.ControlEventArgs)

        Dim row As Foxtable.Row
        Dim Lstviewinfo As Foxtable.WinForm.Listview
        Lstviewinfo = e.Form.Controls("LstViewAccount")
        Lstviewinfo.Enabled = False
        Tables("账户名称").AllowEdit = True
        row = Tables("账户名称").AddNew
        e.Form.Controls("Txt_初始金额").Enabled = True
        e.Form.Controls("Txt_当前金额").Enabled = True
        e.Form.Controls("Txt_账户名称").Enabled = True
        e.Form.Controls("Comb_基本账户").Enabled = True
        e.Form.Controls("Comb_账户币种").Enabled = True
        e.Form.Controls("Txt_备注").Enabled = True
        e.Form.Controls("Btn_确定").Visible = True
        e.Form.Controls("Btn_取消").Visible = True
        e.Form.Controls("Btn_增加").Visible = False
        e.Form.Controls("Btn_删除").Visible = False
        e.Form.Controls("Btn_修改").Visible = False
        e.Form.Controls("Txt_账户名称").Value = ""
        e.Form.Controls("Comb_基本账户").Value = ""
        e.Form.Controls("Comb_账户币种").Value = ""
        e.Form.Controls("Txt_初始金额").Value = ""
        e.Form.Controls("Txt_当前金额").Value = ""
        e.Form.Controls("Txt_备注").Value = ""
        row("创建时间") = Now
        Vars("g_EditFlag") = 1
        CType(e.Form.Controls("Txt_账户名称"),Foxtable.WinForm.TextBox).Select()
    End Sub

    ''' <summary>
    ''' Copies the 公司信息 row whose 单位名 matches the selection into the current row of CurrentTable,
    ''' column by column, reusing each column name. If no row matches, nothing is copied.
    ''' </summary>
    Public Sub AGZne4vTKcyKXDagh(e As Foxtable.ControlEventArgs)
        Dim Comb_OBject As Foxtable.WinForm.ComboBox
        Dim Drd As Foxtable.DataRow
        Comb_OBject = CType(e.Form.Controls("Comb_单位"),Foxtable.WinForm.ComboBox)
        Dim CurrentValue As String
        CurrentValue = CType(Comb_OBject.SelectedValue, String)
        Drd = DataTables("公司信息").Find("单位名='" & CurrentValue & "'")
        Dim Dc As Foxtable.DataCol
        If Not IsNothing(Drd) Then
            For Each Dc In DataTables("公司信息").DataCols
                CurrentTable.Current(Dc.Name) = Drd(Dc.Name)
            Next
        End If
    End Sub

    ''' <summary>
    ''' On first use, 公司信息 is loaded with an empty filter and switched to the connection named in
    ''' Vars("AppDBConnectName"). The 单位 list is then filled with every 单位名.
    ''' </summary>
    Public Sub AfUQrZnRShfxkaHpW(e As Foxtable.ControlEventArgs)
        Dim Comb_company As Foxtable.WinForm.ComboBox
        Comb_company = CType(e.Form.Controls("Comb_单位"),Foxtable.WinForm.ComboBox)
        If Not DataTables.Contains("公司信息") Then
            DataTables.Load("公司信息")
            DataTables("公司信息").LoadFilter = ""
            DataTables("公司信息").ChangeConnection(CStr(Vars("AppDBConnectName")))
        End If
        Comb_company.Items.Clear()
        Comb_company.ComboList = DataTables("公司信息").GetComboListString("单位名", "", "")
    End Sub

    ''' <summary>
    ''' Reads the sender's value as a lunar date, with the 闰月 box marking a leap month. It converts
    ''' the date through Foxtable.Lunar, and WriteValue pushes the solar result into the bound
    ''' field. Values that do not parse are ignored.
    ''' </summary>
    Public Sub Am5qbPv8QshNW5ZFY(e As Foxtable.ControlEventArgs)
        Dim dt As System.DateTime
        If e.Sender.Value Is Nothing Then Exit Sub
        Dim dtp As Foxtable.WinForm.DateTimePicker = e.Form.Controls("阳历生日日期控件")
        Dim chk As Foxtable.WinForm.CheckBox = e.Form.Controls("ChkBox_闰月")
        If DateTime.TryParse(e.Sender.Value, dt) Then '如果能转换成功

            Dim Lyr As New Foxtable.Lunar(dt.Year, dt.Month, dt.Day, chk.Checked)
            Dim d As DateTime
            d = Lyr.SolarDate
            dtp.Value = d
            dtp.WriteValue()

        End If
    End Sub


    ''' <summary>
    ''' The edit flag is set before the data-source window opens, so the flag is already in place
    ''' when that form loads.
    ''' </summary>
    Public Sub A9OABS22UW3HT4CFN(e As Foxtable.ControlEventArgs)
        Vars("g_EditFlag") = 1
        Forms("数据源编辑窗口").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    ''' <summary>
    ''' Toggles the advanced section by resizing the form. A leading-space text ending in ↑ means
    ''' the section is expanded, so it collapses to 340 high; otherwise it expands to 440. X is
    ''' centred: on a 1920-wide screen (1920-470)/2 = 725. Y uses 400 or 500 rather than the real
    ''' height, so on a 1080-high screen the collapsed form sits at 340 and the expanded one at 290.
    ''' </summary>
    Public Sub Ab6aD4doPDPdHUvQN(e As Foxtable.ControlEventArgs)
        Dim Btn_advanced As Foxtable.WinForm.Button
        Btn_advanced = CType(e.Form.Controls("Btn_高级设置"),Foxtable.WinForm.Button)
        Dim pixwidth, pixheight as Integer 
        pixwidth = SysInfo.ScreenWidth
        pixheight = SysInfo.ScreenHeight
        If Btn_advanced.Text = " 高级设置↑" Then

            Btn_advanced.Text = " 高级设置↓"

            e.Form.SetBounds((pixwidth - 470) / 2, (pixheight-400) / 2, 470, 340)

        Else

            Btn_advanced.Text = " 高级设置↑"

            e.Form.SetBounds((pixwidth - 470) / 2, (pixheight-500) / 2, 470, 440)

        End If
    End Sub

    Public Sub AOQ8rNz9FfRiaoAPh(e As Foxtable.ControlEventArgs)
        Forms("创建新数据库窗口").Open(Integer.MaxValue ,Integer.MaxValue )

    End Sub

    ''' <summary>
    ''' Reuses the 取消 button's click logic instead of repeating it.
    ''' </summary>
    Public Sub AnidWyi5mheRWt3Rf(e As Foxtable.ControlEventArgs)
        Dim Btn_Quxiao As Foxtable.WinForm.Button
        Btn_Quxiao = CType(e.Form.Controls("Btn_取消"),Foxtable.WinForm.Button)
        Btn_Quxiao.PerformClick()
    End Sub

    ''' <summary>
    ''' Runs five buttons in a fixed order. Filtering goes first so the statistics, table and both
    ''' pie charts work on the filtered data. Redraw is suspended meanwhile so intermediate states
    ''' are not painted.
    ''' </summary>
    Public Sub AJ22EfmlYmhC2SP5X(e As Foxtable.ControlEventArgs)
        Dim Btn_shaixuan As Foxtable.WinForm.Button
        Dim Btn_tongji As Foxtable.WinForm.Button
        Dim Btn_biaogetongji As Foxtable.WinForm.Button
        Dim Btn_Mapstatistics As Foxtable.WinForm.Button
        Dim Btn_Bingtu1 As Foxtable.WinForm.Button
        If e.Sender.Value Is Nothing Then Exit Sub
        Btn_shaixuan = CType(e.Form.Controls("Btn_数据筛选"),Foxtable.WinForm.Button)
        Btn_tongji = CType(e.Form.Controls("Btn_数据统计"),Foxtable.WinForm.Button)
        Btn_biaogetongji = CType(e.Form.Controls("Btn_生成统计表"),Foxtable.WinForm.Button)
        Btn_Mapstatistics = CType(e.Form.Controls("Btn_生成饼图"),Foxtable.WinForm.Button)
        Btn_Bingtu1 = CType(e.Form.Controls("Btn_生成饼图1"),Foxtable.WinForm.Button)
        e.Form.StopRedraw() '加上为了便于显示执行结果
        
        Btn_shaixuan.PerformClick() '先执行数据筛选
        Btn_tongji.PerformClick()
        Btn_biaogetongji.PerformClick()
        Btn_Mapstatistics.PerformClick()
        Btn_Bingtu1.PerformClick()
        e.Form.ResumeRedraw()
    End Sub
#End Region
#End Region
End Module
