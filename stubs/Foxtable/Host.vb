' Stand-in for the host program: opens a project folder, reads its definition (project.xml, forms/*.xml,
' schema/*.sql), loads the parts' assemblies and runs the project: tables, project/table/control events,
' forms and the main window.
Imports System.Reflection
Imports System.Windows.Forms
Imports Mono.Data.Sqlite

Namespace Foxtable

    Partial Public Class Host
        Public Shared Property ProjectPath As String
        Public Shared Property Project As ProjectDef
        Public Shared ReadOnly Property Forms As New FormCollection()
        Public Shared ReadOnly Property Tables As New TableCollection()
        Public Shared ReadOnly Property DataTables As New DataTableCollection()
        Public Shared ReadOnly Property Vars As New VarCollection()
        Public Shared ReadOnly Property Functions As New FunctionCollection()
        Public Shared ReadOnly Property Connections As New ConnectionCollection()
        Public Shared ReadOnly Property ContextMenus As New RibbonMenu.ContextMenuCollection()
        Public Shared Property MainForm As MainWindow
        Friend Shared ReadOnly Parts As New List(Of Assembly)
        Private Shared _idle As Timer
        ''' <summary>Files and URLs handed to the desktop (the last one first).</summary>
        Public Shared ReadOnly Property Launched As New List(Of String)

        <STAThread>
        Public Shared Sub Main(args As String())
            Application.EnableVisualStyles()
            ' An exception in a project handler shows its message and the program goes on.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            AddHandler Application.ThreadException, Sub(s, e) MessageBox.Show(e.Exception.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Open(If(args.Length > 0, args(0), "project"))
            Application.Run(MainForm)
            ' The project's tray icons go with the program here: left to Mono's finalizer thread, one keeps the process alive.
            For Each f In Parts.Select(Function(a) a.GetType("UserCode")).Where(Function(t) t IsNot Nothing).SelectMany(Function(t) t.GetFields()).Where(Function(x) x.IsStatic AndAlso x.FieldType Is GetType(NotifyIcon))
                DirectCast(f.GetValue(Nothing), NotifyIcon)?.Dispose()
            Next
        End Sub

        Public Shared ReadOnly Property ProjectDataFile As String
            Get
                Return ProjectPath & "Project.db"
            End Get
        End Property

        ''' <summary>Opens a project folder and runs its start-up, as the host does when a project is opened.</summary>
        Public Shared Sub Open(folder As String)
            ProjectPath = System.IO.Path.GetFullPath(folder).TrimEnd("/"c, "\"c) & System.IO.Path.DirectorySeparatorChar
            Project = New ProjectDef(ProjectPath)
            MainForm = New MainWindow()
            For Each p In Project.Parts
                Parts.Add(LoadPart(p))
            Next
            Project.RegisterFunctions()
            Project.CreateDatabases()
            For Each c In Project.Connections
                Connections.Add(c.Key, "Data Source=" & c.Value)
            Next
            For Each def In Project.TableDefs.Values
                Dim e As BeforeLoadInnerTableEventArgs = If(def.Connection = "", New BeforeLoadInnerTableEventArgs(def.Name), New BeforeLoadOuterTableEventArgs(def.Name))
                RaiseProjectEvent(e.GetType().Name.Replace("EventArgs", ""), e)
                If Not e.Cancel Then DataTables.Load(def.Name)
            Next
            For Each m In Project.Menus
                ContextMenus.List.Add(m)
            Next
            MainForm.Show()
            RaiseProjectEvent("AfterOpenProject", Nothing)
            _idle = New Timer With {.Interval = 500}
            AddHandler _idle.Tick, Sub() RaiseProjectEvent("SystemIdle", Nothing)
            _idle.Start()
        End Sub

        Private Shared Function LoadPart(name As String) As Assembly
            Try
                Return Assembly.Load(name)
            Catch ex As System.IO.FileNotFoundException
                Dim root = System.IO.Path.GetDirectoryName(ProjectPath.TrimEnd(System.IO.Path.DirectorySeparatorChar))
                Dim file = System.IO.Directory.GetFiles(root, name & ".dll", System.IO.SearchOption.AllDirectories).Where(Function(f) f.Contains("bin")).OrderByDescending(Function(f) System.IO.File.GetLastWriteTime(f)).First()
                Return Assembly.LoadFrom(file)
            End Try
        End Function

        Public Shared Sub ExitProgram()
            If _idle IsNot Nothing Then _idle.Stop()
            Application.Exit()
        End Sub

        Private Shared Function Handlers(name As String, Optional part As String = Nothing) As IEnumerable(Of MethodInfo)
            Return Parts.Where(Function(a) part Is Nothing OrElse a.GetName().Name = part).
                Select(Function(a) a.GetType("UserCode")).Where(Function(t) t IsNot Nothing).
                Select(Function(t) t.GetMethod(name, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)).Where(Function(m) m IsNot Nothing)
        End Function

        Private Shared Sub Invoke(m As MethodInfo, args As Object)
            Try
                m.Invoke(Nothing, If(m.GetParameters().Length = 0, Nothing, New Object() {args}))
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            End Try
        End Sub

        ''' <summary>Raises a project event: a Sub of that name, or one taking these event arguments.</summary>
        Friend Shared Sub RaiseProjectEvent(name As String, args As Object)
            Dim subs = Handlers(name).ToList()
            If args IsNot Nothing Then
                subs.AddRange(Parts.Select(Function(a) a.GetType("UserCode")).Where(Function(t) t IsNot Nothing).SelectMany(Function(t) t.GetMethods()).
                    Where(Function(m) m.GetParameters().Length = 1 AndAlso m.GetParameters()(0).ParameterType Is args.GetType() AndAlso Not subs.Contains(m)))
            End If
            For Each m In subs
                Invoke(m, args)
            Next
        End Sub

        ''' <summary>Raises a table event in the part that serves that table's events.</summary>
        Friend Shared Sub RaiseTableEvent(tableName As String, name As String, args As Object)
            If Project Is Nothing OrElse Not Project.TableDefs.ContainsKey(tableName) Then Return
            Dim part = Project.TableDefs(tableName).Events
            If part = "" Then Return
            For Each m In Handlers(name, part)
                Invoke(m, args)
            Next
        End Sub

        ''' <summary>Raises the handler the form definition binds to a control's event.</summary>
        Friend Shared Sub RaiseControlEvent(c As WinForm.Control, eventName As String, args As Object)
            Dim handler = c.Definition?.Attribute(eventName)?.Value
            If handler Is Nothing OrElse (TypeOf c Is WinForm.ComboBox AndAlso DirectCast(c, WinForm.ComboBox).Reopening) Then Return
            ' While its list is open Mono's ComboBox is inside its selection: a handler that replaces the list runs after it.
            If TypeOf c.BaseControl Is ComboBox AndAlso DirectCast(c.BaseControl, ComboBox).DroppedDown Then
                c.BaseControl.BeginInvoke(Sub() RaiseHandler(handler, args))
            Else
                RaiseHandler(handler, args)
            End If
        End Sub

        Friend Shared Sub RaiseFormEvent(def As XElement, eventName As String, args As Object)
            Dim handler = def.Attribute(eventName)?.Value
            If handler IsNot Nothing Then RaiseHandler(handler, args)
        End Sub

        Friend Shared Sub RaiseHandler(handler As String, args As Object)
            Dim m = Handlers(handler).FirstOrDefault()
            If m Is Nothing Then Throw New MissingMethodException("UserCode", handler)
            Invoke(m, args)
        End Sub

        Friend Shared Sub OnTableAdded(t As Table)
            If MainForm IsNot Nothing AndAlso t.Name = t.DataTable.Name Then MainForm.AddTable(t)
        End Sub

        Friend Shared Sub OnTableRemoved(t As Table)
            If MainForm IsNot Nothing Then MainForm.RemoveTable(t)
        End Sub

        ''' <summary>The table whose grid has the focus, else the one the user entered last, else the main window's.</summary>
        Friend Shared ReadOnly Property CurrentTable As Table
            Get
                Dim focused = Tables.All.FirstOrDefault(Function(t) t.Grid.ContainsFocus)
                Return If(focused, If(LastEnteredTable(), MainForm.ShownTable))
            End Get
        End Property

        ''' <summary>Hands a file or URL to the desktop's associated program.</summary>
        Friend Shared Sub Shell(target As String)
            Launched.Insert(0, target)
            If Environment.GetEnvironmentVariable("FOXTABLE_NO_SHELL") = "1" Then Return
            Try
                Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("xdg-open", """" & target & """") With {.UseShellExecute = False})
            Catch ex As System.ComponentModel.Win32Exception
            End Try
        End Sub

        Friend Shared Sub ShowHelp(relativePath As String)
            Shell(ProjectPath & relativePath.Replace("\", System.IO.Path.DirectorySeparatorChar))
        End Sub
    End Class
End Namespace
