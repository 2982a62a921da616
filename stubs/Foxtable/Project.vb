' Stand-in for the host's reading of a project: the definition in project.xml (parts, connections, tables,
' function names, context menus), the form definitions in forms/*.xml and the schemas in schema/*.sql.
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Partial Public Class TableDef
        Public Property Name As String
        Public Property Connection As String = ""
        Public Property Events As String = ""
    End Class

    Partial Public Class ProjectDef
        Public ReadOnly Property Folder As String
        Public ReadOnly Property Parts As New List(Of String)
        Public ReadOnly Property Connections As New Dictionary(Of String, String)
        Public ReadOnly Property TableDefs As New Dictionary(Of String, TableDef)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property FormDefs As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Menus As New List(Of RibbonMenu.ContextMenu)
        Private ReadOnly _xml As XElement

        Sub New(folder As String)
            Me.Folder = folder
            _xml = XElement.Load(folder & "project.xml")
            For Each p In _xml.Elements("Part")
                Parts.Add(p.@assembly)
            Next
            For Each c In _xml.Elements("Connection")
                Connections(c.@name) = folder & c.@file
            Next
            For Each t In _xml.Elements("Table")
                TableDefs(t.@name) = New TableDef With {.Name = t.@name, .Connection = If(t.@connection, ""), .Events = If(t.@events, "")}
            Next
            For Each m In _xml.Elements("ContextMenu")
                Menus.Add(New RibbonMenu.ContextMenu(m.@name, m.Elements("Item").Select(Function(i) i.@name)))
                Menus.Last().HookItems(m)
            Next
            If System.IO.Directory.Exists(folder & "forms") Then
                For Each f In System.IO.Directory.GetFiles(folder & "forms", "*.xml")
                    Dim x = XElement.Load(f)
                    FormDefs(x.@name) = x
                Next
            End If
        End Sub

        Public Function TableDef(name As String) As TableDef
            If Not TableDefs.ContainsKey(name) Then Throw New ArgumentException("项目中没有名为[" & name & "]的表")
            Return TableDefs(name)
        End Function

        ''' <summary>Registers the project's named functions (Function name="…" part="…" method="…").</summary>
        Friend Sub RegisterFunctions()
            For Each f In _xml.Elements("Function")
                Dim asm = Host.Parts.First(Function(a) a.GetName().Name = f.@part)
                Host.Functions.Table(f.@name) = asm.GetType("UserCode").GetMethod(f.@method)
            Next
        End Sub

        ''' <summary>Makes each database file that does not exist yet from its schema script.</summary>
        Friend Sub CreateDatabases()
            CreateDatabase(Host.ProjectDataFile, Folder & "schema/Project.sql")
            For Each c In _xml.Elements("Connection")
                CreateDatabase(Folder & c.@file, Folder & "schema/" & c.@schema)
            Next
        End Sub

        Private Shared Sub CreateDatabase(file As String, script As String)
            If System.IO.File.Exists(file) OrElse Not System.IO.File.Exists(script) Then Return
            Using cn = ConnectionCollection.OpenFile(file, True), cmd As New SqliteCommand(System.IO.File.ReadAllText(script), cn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Builds the controls a form definition holds into a WinForms container.</summary>
        Friend Sub BuildChildren(form As WinForm.Form, def As XElement, parent As SWF.Control)
            For Each x In def.Elements()
                Dim c = BuildControl(form, x)
                If c Is Nothing Then Continue For
                c.Definition = x
                Dim b = c.BaseControl
                If x.@text IsNot Nothing AndAlso TypeOf c IsNot WinForm.TableControl Then b.Text = x.@text
                If x.@dock IsNot Nothing Then
                    If x.@w IsNot Nothing Then b.Width = CInt(x.@w)
                    If x.@h IsNot Nothing Then b.Height = CInt(x.@h)
                    b.Dock = CType([Enum].Parse(GetType(DockStyle), x.@dock), DockStyle)
                Else
                    b.Dock = DockStyle.None
                    b.SetBounds(CInt(If(x.@x, "0")), CInt(If(x.@y, "0")), CInt(If(x.@w, "100")), CInt(If(x.@h, "24")))
                End If
                If x.@visible = "False" Then b.Visible = False
                If x.@enabled = "False" Then b.Enabled = False
                If TypeOf c Is WinForm.TabControl Then
                    For Each p In x.Elements("TabPage")
                        Dim page = DirectCast(c, WinForm.TabControl).TabPages.Add(p.@name, p.@text)
                        BuildChildren(form, p, page)
                    Next
                ElseIf TypeOf c Is WinForm.SplitContainer Then
                    Dim s = DirectCast(c, WinForm.SplitContainer)
                    form.Register(s.Panel1)
                    form.Register(s.Panel2)
                    If x.Element("Panel1") IsNot Nothing Then BuildChildren(form, x.Element("Panel1"), s.Panel1.BaseControl)
                    If x.Element("Panel2") IsNot Nothing Then BuildChildren(form, x.Element("Panel2"), s.Panel2.BaseControl)
                ElseIf TypeOf c Is WinForm.Panel Then
                    BuildChildren(form, x, b)
                ElseIf TypeOf c Is WinForm.TreeView AndAlso x.@table IsNot Nothing Then
                    BuildTree(form, DirectCast(c, WinForm.TreeView), x)
                End If
                If x.@bind IsNot Nothing Then Bind(c, x.@bind)
                HookEvents(c, x)
                form.Register(c)
                parent.Controls.Add(b)
                b.BringToFront()
            Next
            ' WinForms docks in reverse z-order: a filling control goes in front, so it takes only what its docked siblings leave.
            For Each b In parent.Controls.Cast(Of SWF.Control)().Where(Function(c) c.Dock = DockStyle.Fill).ToList()
                b.BringToFront()
            Next
        End Sub

        Private Shared Function BuildControl(form As WinForm.Form, x As XElement) As WinForm.Control
            Dim n = x.@name
            Select Case x.Name.LocalName
                Case "Button" : Return New WinForm.Button(form, n, New SWF.Button())
                Case "Label" : Return New WinForm.Label(form, n, New SWF.Label() With {.AutoSize = False})
                Case "LinkLabel" : Return New WinForm.Label(form, n, New SWF.LinkLabel() With {.AutoSize = False})
                Case "TextBox" : Return New WinForm.TextBox(form, n, New SWF.TextBox() With {.Multiline = x.@multiline = "True"})
                Case "ComboBox" : Return New WinForm.ComboBox(form, n, New WinForm.DropDownBox()) With {.ComboList = x.@list}
                Case "DateTimePicker" : Return New WinForm.DateTimePicker(form, n, New SWF.DateTimePicker())
                Case "CheckBox" : Return New WinForm.CheckBox(form, n, New SWF.CheckBox())
                Case "Panel" : Return New WinForm.Panel(form, n, New SWF.Panel())
                Case "SplitContainer"
                    Return New WinForm.SplitContainer(form, n, New SWF.SplitContainer() With {.Orientation = If(x.@orientation = "Horizontal", Orientation.Horizontal, Orientation.Vertical)})
                Case "TabControl" : Return New WinForm.TabControl(form, n, New C1.Win.C1Command.C1DockingTab())
                Case "TreeView" : Return New WinForm.TreeView(form, n, New SWF.TreeView() With {.HideSelection = False})
                Case "ListView" : Return New WinForm.ListView(form, n, New SWF.ListView() With {.View = View.Details})
                Case "Chart" : Return New WinForm.Chart(form, n, New SWF.Panel() With {.BorderStyle = BorderStyle.FixedSingle})
                Case "Table", "RecordGrid"
                    If x.@main = "True" OrElse x.@copy = "True" Then Return FormTable(form, x)
                    Dim source = x.@table
                    If source IsNot Nothing AndAlso Not Host.DataTables.Contains(source) Then Host.DataTables.Load(source)
                    Dim dt = If(source Is Nothing, New DataTable(New System.Data.DataTable(form.Name & "_" & n)), Host.DataTables(source))
                    Dim t As New Table(form.Name & "_" & n, dt)
                    If x.@filter IsNot Nothing Then t.Filter = x.@filter
                    Host.Tables.Add(t)
                    If x.Name.LocalName = "RecordGrid" Then Return New WinForm.RecordGrid(form, n, t)
                    Return New WinForm.TableControl(form, n, t)
            End Select
            Return Nothing
        End Function

        ''' <summary>Binds an input to a column of a table ("表.列"): it shows the current row's value and writes back.</summary>
        Private Shared Sub Bind(c As WinForm.Control, spec As String)
            c.Binding = spec.Split("."c)
            If Not Host.Tables.Contains(c.Binding(0)) Then Return
            Dim t = Host.Tables(c.Binding(0))
            Dim refresh As EventHandler = Sub() c.RefreshFromRow()
            Dim changed As System.ComponentModel.ListChangedEventHandler = Sub() c.RefreshFromRow()
            AddHandler t.Source.CurrentChanged, refresh
            AddHandler t.Source.CurrentItemChanged, refresh
            AddHandler t.Source.ListChanged, changed
            AddHandler c.BaseControl.Disposed, Sub()
                                                   RemoveHandler t.Source.CurrentChanged, refresh
                                                   RemoveHandler t.Source.CurrentItemChanged, refresh
                                                   RemoveHandler t.Source.ListChanged, changed
                                               End Sub
            c.RefreshFromRow()
        End Sub

        ''' <summary>Hooks each event the definition names (attribute event="handler") to the project's handler.</summary>
        Private Shared Sub HookEvents(c As WinForm.Control, x As XElement)
            Dim b = c.BaseControl
            Dim f = c.Form
            For Each a In x.Attributes()
                Dim ev = a.Name.LocalName
                Select Case ev
                    Case "Click" : AddHandler b.Click, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "DoubleClick" : AddHandler b.DoubleClick, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "TextChanged" : AddHandler b.TextChanged, Sub() If Not c.Refreshing Then Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "Enter" : AddHandler b.Enter, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "Leave" : AddHandler b.Leave, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "Validated" : AddHandler b.Validated, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "MouseEnter" : AddHandler b.MouseEnter, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "MouseLeave" : AddHandler b.MouseLeave, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "MouseMove" : AddHandler b.MouseMove, Sub(s, e) Host.RaiseControlEvent(c, ev, New ControlMouseEventArgs(f, c, e))
                    Case "MouseUp" : AddHandler b.MouseUp, Sub(s, e) Host.RaiseControlEvent(c, ev, New ControlMouseEventArgs(f, c, e))
                    Case "MouseDown" : AddHandler b.MouseDown, Sub(s, e) Host.RaiseControlEvent(c, ev, New ControlMouseEventArgs(f, c, e))
                    Case "KeyDown" : AddHandler b.KeyDown, Sub(s, e) Host.RaiseControlEvent(c, ev, New ControlKeyEventArgs(f, c, e.KeyCode))
                    Case "KeyUp" : AddHandler b.KeyUp, Sub(s, e) Host.RaiseControlEvent(c, ev, New ControlKeyEventArgs(f, c, e.KeyCode))
                    Case "ValueChanged"
                        Select Case True
                            Case TypeOf b Is SWF.DateTimePicker : AddHandler DirectCast(b, SWF.DateTimePicker).ValueChanged, Sub() If Not c.Refreshing Then Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                            Case TypeOf b Is SWF.CheckBox : AddHandler DirectCast(b, SWF.CheckBox).CheckedChanged, Sub() If Not c.Refreshing Then Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                            Case Else : AddHandler b.TextChanged, Sub() If Not c.Refreshing Then Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                        End Select
                    Case "SelectedIndexChanged"
                        Select Case True
                            Case TypeOf b Is SWF.ComboBox : AddHandler DirectCast(b, SWF.ComboBox).SelectedIndexChanged, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                            Case TypeOf b Is SWF.TabControl : AddHandler DirectCast(b, SWF.TabControl).SelectedIndexChanged, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                        End Select
                    Case "DropDownOpening" : AddHandler DirectCast(b, SWF.ComboBox).DropDown, Sub() Host.RaiseControlEvent(c, ev, New ControlEventArgs(f, c))
                    Case "BeforeExpand"
                        AddHandler DirectCast(b, SWF.TreeView).BeforeExpand, Sub(s, e) Host.RaiseControlEvent(c, ev, New TreeViewEventArgs(f, c, WinForm.TreeNode.Of(e.Node)))
                    Case "AfterSelect"
                        AddHandler DirectCast(b, SWF.TreeView).AfterSelect, Sub(s, e) Host.RaiseControlEvent(c, ev, New TreeViewEventArgs(f, c, WinForm.TreeNode.Of(e.Node)))
                    Case "NodeMouseDoubleClick"
                        AddHandler DirectCast(b, SWF.TreeView).NodeMouseDoubleClick, Sub(s, e) Host.RaiseControlEvent(c, ev, New TreeViewEventArgs(f, c, WinForm.TreeNode.Of(e.Node)))
                    Case "RowSelected"
                        AddHandler DirectCast(b, SWF.ListView).ItemSelectionChanged, Sub(s, e) If e.IsSelected Then Host.RaiseControlEvent(c, ev, New ListViewRowEventArgs(f))
                End Select
            Next
        End Sub
    End Class
End Namespace
