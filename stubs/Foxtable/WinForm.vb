' Stand-in for the host's form layer: forms built from the project's form definitions (project/forms/*.xml),
' with WinForms controls wrapped as Foxtable.WinForm.*, inputs bound to table columns, and each control
' event raising the project's handler bound to it.
Imports System.Windows.Forms
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Partial Public Class FormCollection
        Implements IEnumerable(Of WinForm.Form)
        Private ReadOnly _forms As New Dictionary(Of String, WinForm.Form)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As WinForm.Form
            Get
                If Not _forms.ContainsKey(name) Then
                    If Not Host.Project.FormDefs.ContainsKey(name) Then Throw New ArgumentException("没有名为[" & name & "]的窗口")
                    _forms(name) = New WinForm.Form(name, Host.Project.FormDefs(name))
                End If
                Return _forms(name)
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Host.Project.FormDefs.ContainsKey(name)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of WinForm.Form) Implements IEnumerable(Of WinForm.Form).GetEnumerator
            Return Host.Project.FormDefs.Keys.Select(Function(n) Item(n)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Foxtable.WinForm

    Partial Public Class Form
        Public ReadOnly Property Name As String
        Private ReadOnly _def As XElement
        Private _base As SWF.Form
        Private ReadOnly _controls As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
        Private _opened As Boolean

        Sub New(name As String, def As XElement)
            Me.Name = name
            _def = def
        End Sub

        Public ReadOnly Property BaseForm As SWF.Form
            Get
                If _base Is Nothing Then Build()
                Return _base
            End Get
        End Property

        ''' <summary>The form's client area.</summary>
        Public ReadOnly Property Panel As SWF.Control
            Get
                Return BaseForm
            End Get
        End Property

        Public ReadOnly Property Opened As Boolean
            Get
                Return _opened
            End Get
        End Property

        Public ReadOnly Property Controls As ControlCollection
            Get
                If _base Is Nothing Then Build()
                Return New ControlCollection(_controls)
            End Get
        End Property

        Friend Sub Register(c As Control)
            _controls(c.Name) = c
        End Sub

        Private Sub Build()
            _base = New SWF.Form With {.Text = If(_def.@text, Name), .StartPosition = FormStartPosition.CenterScreen,
                .Width = CInt(If(_def.@width, "800")), .Height = CInt(If(_def.@height, "600")), .KeyPreview = True}
            Host.Project.BuildChildren(Me, _def, _base)
            ' On Mono an open form made TopLevel = False is hidden: put into another control, it shows there.
            AddHandler _base.ParentChanged, Sub(s, a) If _opened AndAlso DirectCast(s, SWF.Form).Parent IsNot Nothing Then DirectCast(s, SWF.Form).Show()
            AddHandler _base.FormClosing, Sub(s, a) Host.RaiseFormEvent(_def, "BeforeClose", New FormEventArgs(Me))
            AddHandler _base.FormClosed, Sub()
                                             _opened = False
                                             _base = Nothing
                                             _controls.Clear()
                                             Host.RaiseFormEvent(_def, "AfterClose", New FormEventArgs(Me))
                                         End Sub
        End Sub

        Public Sub Open()
            Open(Integer.MaxValue, Integer.MaxValue)
        End Sub

        ''' <summary>Shows the form (x, y = Integer.MaxValue: centred). The caller goes on at once.</summary>
        Public Sub Open(x As Integer, y As Integer)
            If _opened Then BaseForm.Activate() : Return
            Dim f = BaseForm
            If x <> Integer.MaxValue OrElse y <> Integer.MaxValue Then
                f.StartPosition = FormStartPosition.Manual
                f.Location = New System.Drawing.Point(x, y)
            End If
            _opened = True
            If _def.@dock IsNot Nothing Then Host.MainForm.DockForm(f, _def.@dock) Else f.Show()
            Host.RaiseFormEvent(_def, "AfterLoad", New FormEventArgs(Me))
        End Sub

        Public Sub Show()
            Open()
        End Sub

        Public Sub Show(x As Integer, y As Integer)
            Open(x, y)
        End Sub

        Public Sub Close()
            If _opened Then _base.Close()
        End Sub

        Public Sub SetTheme(themeName As String)
            BaseForm.Tag = themeName
            BaseForm.BackColor = ThemeColor(themeName)
        End Sub

        Public Sub StopRedraw()
            BaseForm.SuspendLayout()
        End Sub

        Public Sub ResumeRedraw()
            BaseForm.ResumeLayout()
        End Sub

        Public Sub SetBounds(x As Integer, y As Integer, width As Integer, height As Integer)
            BaseForm.SetBounds(x, y, width, height)
        End Sub

        Public Function CreateControl(name As String, kind As ControlTypeEnum) As Control
            Dim c As Control
            Select Case kind
                Case ControlTypeEnum.Panel : c = New Panel(Me, name, New SWF.Panel())
                Case ControlTypeEnum.Button : c = New Button(Me, name, New SWF.Button())
                Case ControlTypeEnum.TextBox : c = New TextBox(Me, name, New SWF.TextBox())
                Case Else : c = New Label(Me, name, New SWF.Label())
            End Select
            Register(c)
            Return c
        End Function
    End Class

    Partial Public Class ControlCollection
        Implements IEnumerable(Of Control)
        Private ReadOnly _map As Dictionary(Of String, Control)
        Sub New(map As Dictionary(Of String, Control))
            _map = map
        End Sub
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                If Not _map.ContainsKey(name) Then Throw New ArgumentException("窗口中没有名为[" & name & "]的控件")
                Return _map(name)
            End Get
        End Property
        Public Function Contains(name As String) As Boolean
            Return _map.ContainsKey(name)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Control) Implements IEnumerable(Of Control).GetEnumerator
            Return _map.Values.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A control of a form: a WinForms control with the members the project's code uses.</summary>
    Partial Public Class Control
        Public ReadOnly Property Name As String
        Public ReadOnly Property Form As Form
        Public ReadOnly Property BaseControl As SWF.Control
        Friend Binding As String()
        Friend Definition As XElement
        Friend Refreshing As Boolean

        Sub New(form As Form, name As String, base As SWF.Control)
            Me.Form = form
            Me.Name = name
            BaseControl = base
            base.Name = name
        End Sub

        Public Property Visible As Boolean
            Get
                Return BaseControl.Visible
            End Get
            Set(value As Boolean)
                BaseControl.Visible = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return BaseControl.Enabled
            End Get
            Set(value As Boolean)
                BaseControl.Enabled = value
            End Set
        End Property

        Public Overridable Property Text As String
            Get
                Return BaseControl.Text
            End Get
            Set(value As String)
                BaseControl.Text = value
            End Set
        End Property

        Public Property Font As System.Drawing.Font
            Get
                Return BaseControl.Font
            End Get
            Set(value As System.Drawing.Font)
                BaseControl.Font = value
            End Set
        End Property

        Public Property Dock As DockStyle
            Get
                Return BaseControl.Dock
            End Get
            Set(value As DockStyle)
                BaseControl.Dock = value
            End Set
        End Property

        Public Sub [Select]()
            BaseControl.Select()
            BaseControl.Focus()
        End Sub

        ''' <summary>The table and column this input is bound to (definition attribute bind="表.列").</summary>
        Friend ReadOnly Property BoundTable As Table
            Get
                If Binding Is Nothing OrElse Not Host.Tables.Contains(Binding(0)) Then Return Nothing
                Return Host.Tables(Binding(0))
            End Get
        End Property

        Friend ReadOnly Property BoundColumn As System.Data.DataColumn
            Get
                Dim t = BoundTable
                Return If(t Is Nothing, Nothing, t.DataTable.Base.Columns(Binding(1)))
            End Get
        End Property

        ''' <summary>Writes the input's value into the bound column of the current row.</summary>
        Public Sub WriteValue()
            Dim t = BoundTable
            If t Is Nothing OrElse Refreshing OrElse t.Current Is Nothing Then Return
            Dim v = ValueForColumn()
            If Equals(t.Current(Binding(1)), v) Then Return
            Refreshing = True
            Try
                t.Current(Binding(1)) = v
            Finally
                Refreshing = False
            End Try
        End Sub

        ''' <summary>The value the input writes to its column: its text in the column's type (Nothing when empty).</summary>
        Friend Overridable Function ValueForColumn() As Object
            Return Convert(BaseControl.Text)
        End Function

        ''' <summary>An input's text as its value: Nothing when empty, else in the bound column's type.</summary>
        Friend Function TextValue() As Object
            If BaseControl.Text = "" Then Return Nothing
            Return If(BoundColumn Is Nothing, BaseControl.Text, Convert(BaseControl.Text))
        End Function

        ''' <summary>Shows the bound column's value of the current row.</summary>
        Friend Overridable Sub ShowValue(v As Object)
        End Sub

        Friend Sub RefreshFromRow()
            Dim t = BoundTable
            If t Is Nothing OrElse Refreshing Then Return
            Refreshing = True
            Try
                ShowValue(If(t.Current Is Nothing, Nothing, t.Current(Binding(1))))
            Finally
                Refreshing = False
            End Try
        End Sub

        Friend Function ColumnFormat() As String
            Dim c = BoundColumn
            Return If(c Is Nothing, Nothing, CStr(c.ExtendedProperties("Format")))
        End Function

        Friend Function Convert(value As Object) As Object
            Dim c = BoundColumn
            If value Is Nothing OrElse c Is Nothing Then Return value
            If TypeOf value Is String AndAlso value = "" Then Return Nothing
            Try
                If c.DataType Is GetType(Date) AndAlso TypeOf value Is String Then Return Date.Parse(CStr(value))
                If c.DataType Is GetType(Decimal) OrElse c.DataType Is GetType(Double) Then
                    Return System.Convert.ChangeType(Decimal.Parse(CStr(value), Globalization.NumberStyles.Any), c.DataType)
                End If
                Return System.Convert.ChangeType(value, c.DataType)
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function
    End Class

    Partial Public Class Button
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.Control)
            MyBase.New(form, name, base)
        End Sub
        ''' <summary>Clicks the button at once (its Click event, so the handler bound to it), whether or not it is shown.</summary>
        Public Sub PerformClick()
            Try
                GetType(SWF.Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(BaseControl, New Object() {EventArgs.Empty})
            Catch ex As Reflection.TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            End Try
        End Sub
    End Class

    Partial Public Class Label
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.Control)
            MyBase.New(form, name, base)
        End Sub
    End Class

    Partial Public Class CheckBox
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.CheckBox)
            MyBase.New(form, name, base)
            AddHandler base.CheckedChanged, Sub() WriteValue()
        End Sub
        Public Property Checked As Boolean
            Get
                Return DirectCast(BaseControl, SWF.CheckBox).Checked
            End Get
            Set(value As Boolean)
                DirectCast(BaseControl, SWF.CheckBox).Checked = value
            End Set
        End Property
        Public Property Value As Object
            Get
                Return Checked
            End Get
            Set(value As Object)
                Checked = If(value Is Nothing, False, CBool(value))
            End Set
        End Property
        Friend Overrides Function ValueForColumn() As Object
            Return Checked
        End Function
        Friend Overrides Sub ShowValue(v As Object)
            Checked = If(v Is Nothing, False, CBool(v))
        End Sub
    End Class

    Partial Public Class TextBox
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.TextBox)
            MyBase.New(form, name, base)
            AddHandler base.TextChanged, Sub() WriteValue()
        End Sub

        Private ReadOnly Property Box As SWF.TextBox
            Get
                Return DirectCast(BaseControl, SWF.TextBox)
            End Get
        End Property

        Private _formatString As String
        ''' <summary>The display format of the value (else the bound column's format).</summary>
        Public Property FormatString As String
            Get
                Return _formatString
            End Get
            Set(value As String)
                _formatString = value
                RefreshFromRow()
            End Set
        End Property

        ''' <summary>The input's value; Nothing when it is empty.</summary>
        Public Property Value As Object
            Get
                Return TextValue()
            End Get
            Set(value As Object)
                Box.Text = Display(value)
            End Set
        End Property

        Private Function Display(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim fmt = If(FormatString, ColumnFormat())
            If fmt <> "" AndAlso TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(fmt, Nothing)
            Return CStr(value)
        End Function

        Public Property [ReadOnly] As Boolean
            Get
                Return Box.ReadOnly
            End Get
            Set(value As Boolean)
                Box.ReadOnly = value
            End Set
        End Property

        Friend Overrides Sub ShowValue(v As Object)
            Box.Text = Display(v)
        End Sub
    End Class

    Partial Public Class ComboBox
        Inherits Control
        Friend Reopening As Boolean
        Sub New(form As Form, name As String, base As SWF.ComboBox)
            MyBase.New(form, name, base)
            AddHandler base.TextChanged, Sub() WriteValue()
            AddHandler base.FontChanged, Sub() FitRows(base)
            AddHandler base.DropDown, Sub()
                                          Dim clicked = SWF.Control.MouseButtons <> MouseButtons.None
                                          If Not Reopening AndAlso Definition?.@DropDownOpening IsNot Nothing Then base.BeginInvoke(Sub() Reopen(clicked))
                                      End Sub
        End Sub

        ''' <summary>Mono's list rows are as high as the font's Latin lines: Chinese text in a larger font is not drawn in them.
        ''' The rows get the height of a Chinese character in the box's font.</summary>
        Friend Shared Sub FitRows(box As SWF.ComboBox)
            box.ItemHeight = TextRenderer.MeasureText("中", box.Font).Height
        End Sub

        ''' <summary>Mono sizes the list before the DropDown handler fills it, and opens none on a click while it is empty:
        ''' the list opens again with the handler's items.</summary>
        Private Sub Reopen(clicked As Boolean)
            If Box.Items.Count = 0 OrElse Not (Box.DroppedDown OrElse clicked) Then Return
            Reopening = True
            Box.DroppedDown = False
            Box.DroppedDown = True
            Reopening = False
        End Sub

        Private ReadOnly Property Box As SWF.ComboBox
            Get
                Return DirectCast(BaseControl, SWF.ComboBox)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return TextValue()
            End Get
            Set(value As Object)
                Box.Text = If(value Is Nothing, "", CStr(value))
            End Set
        End Property

        ''' <summary>Replaces the list with the items of a "a|b|c" string.</summary>
        Public Property ComboList As String
            Get
                Return String.Join("|", Box.Items.Cast(Of Object).Select(Function(x) CStr(x)))
            End Get
            Set(value As String)
                Dim text = Box.Text
                Box.Items.Clear()
                If value IsNot Nothing Then Box.Items.AddRange(value.Split("|"c).Where(Function(x) x <> "").Cast(Of Object).ToArray())
                Box.Text = text
            End Set
        End Property

        Public ReadOnly Property Items As SWF.ComboBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Box.SelectedIndex
            End Get
            Set(value As Integer)
                Box.SelectedIndex = value
            End Set
        End Property

        Public ReadOnly Property SelectedValue As Object
            Get
                Return Box.SelectedItem
            End Get
        End Property

        Public Sub OpenDropDown()
            Box.DroppedDown = True
        End Sub

        Friend Overrides Sub ShowValue(v As Object)
            Box.Text = If(v Is Nothing, "", CStr(v))
        End Sub
    End Class

    ''' <summary>The forms' drop-down box. Mono raises no TextChanged when an item is chosen, typed or pasted whose text
    ''' the box showed before another text, and keeps the selected index when the text leaves its item, so that choosing
    ''' that item again changes nothing: here both go as in WinForms.</summary>
    Friend Class DropDownBox
        Inherits SWF.ComboBox
        Private _raisedText As String = ""
        Private _clearing As Boolean

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            If _clearing Then Return
            If SelectedIndex >= 0 AndAlso Text <> GetItemText(SelectedItem) Then
                Dim kept = Text, caret = SelectionStart
                _clearing = True
                SelectedIndex = -1
                Text = kept
                _clearing = False
                SelectionStart = caret
            End If
            _raisedText = Text
            MyBase.OnTextChanged(e)
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            If _clearing Then Return
            If Text <> _raisedText Then OnTextChanged(EventArgs.Empty)
            MyBase.OnSelectedIndexChanged(e)
        End Sub

        ''' <summary>The keys reach the edit field through the box (WM_KEYDOWN, WM_KEYUP, WM_CHAR): a text they type or paste
        ''' raises TextChanged here where Mono raised none.</summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)
            If m.Msg >= &H100 AndAlso m.Msg <= &H102 AndAlso Text <> _raisedText Then OnTextChanged(EventArgs.Empty)
        End Sub
    End Class

    Partial Public Class DateTimePicker
        Inherits Control
        Private _empty As Boolean = True
        Sub New(form As Form, name As String, base As SWF.DateTimePicker)
            MyBase.New(form, name, base)
            base.Format = DateTimePickerFormat.Custom
            base.CustomFormat = " "
            AddHandler base.ValueChanged, Sub()
                                              If Refreshing Then Return
                                              _empty = False
                                              base.CustomFormat = "yyyy-MM-dd"
                                              WriteValue()
                                          End Sub
        End Sub

        Private ReadOnly Property Picker As SWF.DateTimePicker
            Get
                Return DirectCast(BaseControl, SWF.DateTimePicker)
            End Get
        End Property

        ''' <summary>The chosen date; Nothing when empty.</summary>
        Public Property Value As Object
            Get
                Return If(_empty, Nothing, CObj(Picker.Value.Date))
            End Get
            Set(value As Object)
                ' A date set by code raises ValueChanged, as the WinForms picker does, when it differs.
                If IsEmpty(value) Then ShowValue(value) Else Show(value)
                WriteValue()
            End Set
        End Property

        Friend Overrides Function ValueForColumn() As Object
            Return Value
        End Function

        Friend Overrides Sub ShowValue(v As Object)
            Dim was = Refreshing
            Refreshing = True
            Show(v)
            Refreshing = was
        End Sub

        Private Sub Show(v As Object)
            _empty = IsEmpty(v)
            Picker.CustomFormat = If(_empty, " ", "yyyy-MM-dd")
            If Not _empty Then Picker.Value = CDate(v)
            Picker.Invalidate() ' Mono does not redraw a picker whose format alone changed
        End Sub

        Private Shared Function IsEmpty(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is Date AndAlso CDate(v) = Date.MinValue)
        End Function
    End Class

    Partial Public Class Panel
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.Control)
            MyBase.New(form, name, base)
        End Sub
    End Class

    Partial Public Class SplitContainer
        Inherits Control
        Public ReadOnly Property Panel1 As Panel
        Public ReadOnly Property Panel2 As Panel
        Sub New(form As Form, name As String, base As SWF.SplitContainer)
            MyBase.New(form, name, base)
            Panel1 = New Panel(form, name & ".Panel1", base.Panel1)
            Panel2 = New Panel(form, name & ".Panel2", base.Panel2)
        End Sub
        Public Property SplitterDistance As Integer
            Get
                Return DirectCast(BaseControl, SWF.SplitContainer).SplitterDistance
            End Get
            Set(value As Integer)
                Try
                    DirectCast(BaseControl, SWF.SplitContainer).SplitterDistance = value
                Catch ex As InvalidOperationException
                End Try
            End Set
        End Property
    End Class

    ''' <summary>A table control: a grid showing a Table of the project.</summary>
    Partial Public Class TableControl
        Inherits Control
        Public ReadOnly Property Table As Table
        Sub New(form As Form, name As String, table As Table)
            MyBase.New(form, name, table.Grid)
            Me.Table = table
        End Sub
    End Class

    Partial Public Class RecordGrid
        Inherits Control
        Public ReadOnly Property Table As Table
        Sub New(form As Form, name As String, table As Table)
            MyBase.New(form, name, New RecordView(table))
            Me.Table = table
        End Sub
    End Class

    ''' <summary>A chart; printing hands it to the print preview of its picture.</summary>
    Partial Public Class Chart
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.Control)
            MyBase.New(form, name, base)
        End Sub
    End Class

    Partial Public Class TabControl
        Inherits Control
        Sub New(form As Form, name As String, base As C1.Win.C1Command.C1DockingTab)
            MyBase.New(form, name, base)
        End Sub
        Private ReadOnly Property Tabs As C1.Win.C1Command.C1DockingTab
            Get
                Return DirectCast(BaseControl, C1.Win.C1Command.C1DockingTab)
            End Get
        End Property
        Public ReadOnly Property TabPages As TabPages
            Get
                Return New TabPages(Tabs)
            End Get
        End Property
        Public Property SelectedIndex As Integer
            Get
                Return Tabs.SelectedIndex
            End Get
            Set(value As Integer)
                Tabs.SelectedIndex = value
            End Set
        End Property
        Public ReadOnly Property SelectedPage As TabPage
            Get
                Return DirectCast(Tabs.SelectedTab, TabPage)
            End Get
        End Property
    End Class

    Partial Public Class TabPages
        Private ReadOnly _tabs As SWF.TabControl
        Sub New(tabs As SWF.TabControl)
            _tabs = tabs
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _tabs.TabPages.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As TabPage
            Get
                Return DirectCast(_tabs.TabPages(index), TabPage)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As TabPage
            Get
                Return DirectCast(_tabs.TabPages(name), TabPage)
            End Get
        End Property
        Public Function Contains(name As String) As Boolean
            Return _tabs.TabPages.ContainsKey(name)
        End Function
        Public Function Add(name As String, text As String) As TabPage
            Dim p As New TabPage With {.Name = name, .Text = text}
            _tabs.TabPages.Add(p)
            Return p
        End Function
    End Class

    Partial Public Class TabPage
        Inherits C1.Win.C1Command.C1DockingTabPage
        Private _image As System.Drawing.Image
        Public Property Image As System.Drawing.Image
            Get
                Return _image
            End Get
            Set(value As System.Drawing.Image)
                _image = value
            End Set
        End Property
        Public Sub AddControl(c As Control)
            Controls.Add(c.BaseControl)
        End Sub
    End Class

    Partial Public Class TreeView
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.TreeView)
            MyBase.New(form, name, base)
        End Sub
        Friend ReadOnly Property Tree As SWF.TreeView
            Get
                Return DirectCast(BaseControl, SWF.TreeView)
            End Get
        End Property
        Public Property SelectedNode As TreeNode
            Get
                Return TreeNode.Of(Tree.SelectedNode)
            End Get
            Set(value As TreeNode)
                Tree.SelectedNode = If(value Is Nothing, Nothing, value.Base)
            End Set
        End Property
        Public ReadOnly Property Nodes As TreeNodes
            Get
                Return New TreeNodes(Tree.Nodes)
            End Get
        End Property
        ''' <summary>Every node of the tree, a snapshot.</summary>
        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                Return TreeNode.Descendants(Tree.Nodes)
            End Get
        End Property
    End Class

    Partial Public Class TreeNodes
        Implements IEnumerable(Of TreeNode)
        Private ReadOnly _nodes As SWF.TreeNodeCollection
        Sub New(nodes As SWF.TreeNodeCollection)
            _nodes = nodes
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _nodes.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As TreeNode
            Get
                Return TreeNode.Of(_nodes(index))
            End Get
        End Property
        Public Sub Clear()
            _nodes.Clear()
        End Sub
        Public Function Add(text As String) As TreeNode
            Return TreeNode.Of(_nodes.Add(text))
        End Function
        Public Function Add(name As String, text As String, imageKey As String) As TreeNode
            Dim n = _nodes.Add(CStr(name), CStr(text), CStr(imageKey), CStr(imageKey))
            UseImage(n, CStr(imageKey))
            Return TreeNode.Of(n)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
            Return _nodes.Cast(Of SWF.TreeNode).Select(Function(n) TreeNode.Of(n)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class TreeNode
        Public ReadOnly Property Base As SWF.TreeNode
        Private Sub New(n As SWF.TreeNode)
            Base = n
        End Sub
        Friend Shared Function [Of](n As SWF.TreeNode) As TreeNode
            If n Is Nothing Then Return Nothing
            If TypeOf n.Tag IsNot TreeNode Then n.Tag = New TreeNode(n)
            Return DirectCast(n.Tag, TreeNode)
        End Function
        Friend Shared Function Descendants(nodes As SWF.TreeNodeCollection) As List(Of TreeNode)
            Dim list As New List(Of TreeNode)
            For Each n As SWF.TreeNode In nodes
                list.Add([Of](n))
                list.AddRange(Descendants(n.Nodes))
            Next
            Return list
        End Function
        Public ReadOnly Property Name As String
            Get
                Return Base.Name
            End Get
        End Property
        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return Base.Index
            End Get
        End Property
        Public ReadOnly Property Level As Integer
            Get
                Return Base.Level
            End Get
        End Property
        Public ReadOnly Property ParentNode As TreeNode
            Get
                Return [Of](Base.Parent)
            End Get
        End Property
        Public ReadOnly Property Nodes As TreeNodes
            Get
                Return New TreeNodes(Base.Nodes)
            End Get
        End Property
        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                Return Descendants(Base.Nodes)
            End Get
        End Property
        Public Property Expanded As Boolean
            Get
                Return Base.IsExpanded
            End Get
            Set(value As Boolean)
                If value Then Base.Expand() Else Base.Collapse()
            End Set
        End Property
        Private ReadOnly Property Siblings As SWF.TreeNodeCollection
            Get
                Return If(Base.Parent Is Nothing, Base.TreeView.Nodes, Base.Parent.Nodes)
            End Get
        End Property
        Public Sub MoveUp()
            Move(-1)
        End Sub
        Public Sub MoveDown()
            Move(1)
        End Sub
        Private Sub Move(delta As Integer)
            Dim siblings = Me.Siblings
            Dim i = Base.Index + delta
            If i < 0 OrElse i >= siblings.Count Then Return
            Dim tree = Base.TreeView
            Dim selected = tree IsNot Nothing AndAlso tree.SelectedNode Is Base
            siblings.Remove(Base)
            siblings.Insert(i, Base)
            If selected Then tree.SelectedNode = Base
        End Sub
        Public Sub Delete()
            Base.Remove()
        End Sub
        Public Sub Expand()
            Base.Expand()
        End Sub
    End Class

    Partial Public Class ListView
        Inherits Control
        Sub New(form As Form, name As String, base As SWF.ListView)
            MyBase.New(form, name, base)
            base.FullRowSelect = True
            base.HideSelection = False
        End Sub
        Friend ReadOnly Property List As SWF.ListView
            Get
                Return DirectCast(BaseControl, SWF.ListView)
            End Get
        End Property
        Public Sub StopRedraw()
            List.BeginUpdate()
        End Sub
        Public Sub ResumeRedraw()
            List.EndUpdate()
        End Sub
        Public ReadOnly Property Groups As New ListViewGroups(Me)
        Public ReadOnly Property Rows As New ListViewRows(Me)
        Public ReadOnly Property Columns As New ListViewColumns(Me)
        Public ReadOnly Property Images As SWF.ImageList.ImageCollection
            Get
                If List.SmallImageList Is Nothing Then List.SmallImageList = New ImageList()
                Return List.SmallImageList.Images
            End Get
        End Property
        Public Property View As View
            Get
                Return List.View
            End Get
            Set(value As View)
                List.View = value
            End Set
        End Property
        Public Property GridLines As Boolean
            Get
                Return List.GridLines
            End Get
            Set(value As Boolean)
                List.GridLines = value
            End Set
        End Property
        Friend CurrentSet As ListViewRow
        ''' <summary>The selected row, else the row last made current by code.</summary>
        Public Property Current As ListViewRow
            Get
                If List.SelectedItems.Count = 0 Then Return CurrentSet
                Return ListViewRow.Of(Me, List.SelectedItems(0))
            End Get
            Set(value As ListViewRow)
                CurrentSet = value
                List.SelectedItems.Clear()
                If value IsNot Nothing Then value.Selected = True
            End Set
        End Property
    End Class

    Partial Public Class ListViewGroups
        Private ReadOnly _owner As ListView
        Sub New(owner As ListView)
            _owner = owner
        End Sub
        Public Sub Clear()
            _owner.List.Groups.Clear()
        End Sub
        Public Function Add() As ListViewGroup
            Dim g As New SWF.ListViewGroup()
            _owner.List.Groups.Add(g)
            Return New ListViewGroup(g)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.List.Groups.Count
            End Get
        End Property
    End Class

    Partial Public Class ListViewGroup
        Friend ReadOnly Base As SWF.ListViewGroup
        Sub New(g As SWF.ListViewGroup)
            Base = g
        End Sub
        Public Property Name As String
            Get
                Return Base.Name
            End Get
            Set(value As String)
                Base.Name = value
            End Set
        End Property
        Public Property Text As String
            Get
                Return Base.Header
            End Get
            Set(value As String)
                Base.Header = value
            End Set
        End Property
    End Class

    Partial Public Class ListViewColumns
        Private ReadOnly _owner As ListView
        Sub New(owner As ListView)
            _owner = owner
        End Sub
        Public Function Add() As ListViewColumn
            Dim c As New ColumnHeader()
            _owner.List.Columns.Add(c)
            Return New ListViewColumn(c)
        End Function
        Default Public ReadOnly Property Item(name As String) As ListViewColumn
            Get
                Return New ListViewColumn(_owner.List.Columns(name))
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.List.Columns.Count
            End Get
        End Property
        Public Sub Clear()
            _owner.List.Columns.Clear()
        End Sub
    End Class

    Partial Public Class ListViewColumn
        Friend ReadOnly Base As ColumnHeader
        Sub New(c As ColumnHeader)
            Base = c
        End Sub
        Public Property Name As String
            Get
                Return Base.Name
            End Get
            Set(value As String)
                Base.Name = value
            End Set
        End Property
        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return Base.Width
            End Get
            Set(value As Integer)
                Base.Width = value
            End Set
        End Property
        Public Property TextAlign As HorizontalAlignment
            Get
                Return Base.TextAlign
            End Get
            Set(value As HorizontalAlignment)
                Base.TextAlign = value
            End Set
        End Property
    End Class

    Partial Public Class ListViewRows
        Implements IEnumerable(Of ListViewRow)
        Private ReadOnly _owner As ListView
        Sub New(owner As ListView)
            _owner = owner
        End Sub
        Public Sub Clear()
            _owner.List.Items.Clear()
        End Sub
        Public Function Add() As ListViewRow
            Dim item As New SWF.ListViewItem(New String(_owner.List.Columns.Count - 1) {})
            _owner.List.Items.Add(item)
            Return ListViewRow.Of(_owner, item)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.List.Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ListViewRow
            Get
                Return ListViewRow.Of(_owner, _owner.List.Items(index))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ListViewRow) Implements IEnumerable(Of ListViewRow).GetEnumerator
            Return _owner.List.Items.Cast(Of SWF.ListViewItem).Select(Function(i) ListViewRow.Of(_owner, i)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class ListViewRow
        Private ReadOnly _owner As ListView
        Public ReadOnly Property Base As SWF.ListViewItem
        Public Property Tag As Object
        Private Sub New(owner As ListView, item As SWF.ListViewItem)
            _owner = owner
            Base = item
        End Sub
        Friend Shared Function [Of](owner As ListView, item As SWF.ListViewItem) As ListViewRow
            If TypeOf item.Tag IsNot ListViewRow Then item.Tag = New ListViewRow(owner, item)
            Return DirectCast(item.Tag, ListViewRow)
        End Function
        ''' <summary>The text of the row in the column of that name.</summary>
        Default Public Property Item(colName As String) As Object
            Get
                Return Base.SubItems(ColumnIndex(colName)).Text
            End Get
            Set(value As Object)
                Dim i = ColumnIndex(colName)
                While Base.SubItems.Count <= i
                    Base.SubItems.Add("")
                End While
                Base.SubItems(i).Text = If(value Is Nothing, "", CStr(value))
            End Set
        End Property
        Private Function ColumnIndex(colName As String) As Integer
            Dim c = _owner.List.Columns(CStr(colName))
            If c Is Nothing Then Throw New ArgumentException("列表中没有名为[" & colName & "]的列")
            Return c.Index
        End Function
        ''' <summary>The name of the row's group.</summary>
        Public Property Group As String
            Get
                Return If(Base.Group Is Nothing, Nothing, Base.Group.Name)
            End Get
            Set(value As String)
                Base.Group = _owner.List.Groups.Cast(Of SWF.ListViewGroup).FirstOrDefault(Function(g) g.Name = value)
            End Set
        End Property
        Public Property Selected As Boolean
            Get
                Return Base.Selected
            End Get
            Set(value As Boolean)
                Base.Selected = value
                If value Then Base.Focused = True
            End Set
        End Property
        Public Sub Delete()
            If _owner.CurrentSet Is Me Then _owner.CurrentSet = Nothing
            Base.Remove()
        End Sub
    End Class
End Namespace
