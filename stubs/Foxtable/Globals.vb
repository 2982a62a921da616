' Stand-in for the host's global objects that the project's code reaches unqualified (module OO_00oOO),
' and the plain utility classes of the Foxtable namespace.
Imports System.Windows.Forms

Namespace Foxtable

    Partial Public Module OO_00oOO
        Public ReadOnly Property Forms As FormCollection
            Get
                Return Host.Forms
            End Get
        End Property
        Public ReadOnly Property Tables As TableCollection
            Get
                Return Host.Tables
            End Get
        End Property
        Public ReadOnly Property DataTables As DataTableCollection
            Get
                Return Host.DataTables
            End Get
        End Property
        Public ReadOnly Property Vars As VarCollection
            Get
                Return Host.Vars
            End Get
        End Property
        Public ReadOnly Property Functions As FunctionCollection
            Get
                Return Host.Functions
            End Get
        End Property
        Public ReadOnly Property Connections As ConnectionCollection
            Get
                Return Host.Connections
            End Get
        End Property
        Public ReadOnly Property FileSys As New FileSystem()
        Public ReadOnly Property ContextMenus As RibbonMenu.ContextMenuCollection
            Get
                Return Host.ContextMenus
            End Get
        End Property
        Public ReadOnly Property ChinesFunctions As New ChineseFunctions()
        Public ReadOnly Property SysInfo As New SystemInfo()
        Public ReadOnly Property Syscmd As New SystemCommands()
        Public ReadOnly Property ApplicationMenu As AppMenu
            Get
                Return Host.MainForm.ApplicationMenu
            End Get
        End Property
        Public ReadOnly Property QAT As QuickAccessToolbar
            Get
                Return Host.MainForm.QAT
            End Get
        End Property
        Public ReadOnly Property BaseMainForm As System.Windows.Forms.Form
            Get
                Return Host.MainForm
            End Get
        End Property
        ''' <summary>The project folder, with a trailing separator.</summary>
        Public ReadOnly Property ProjectPath As String
            Get
                Return Host.ProjectPath
            End Get
        End Property
        Public Property TableCaptionVisible As Boolean
            Get
                Return Host.MainForm.TableCaptionVisible
            End Get
            Set(value As Boolean)
                Host.MainForm.TableCaptionVisible = value
            End Set
        End Property
        Public Property RibbonTheme As String = "Office2010Blue"
        Public Property GridTheme As String = "Office2010Blue"
        Public Property ControlTheme As String = "Office2010Blue"

        ''' <summary>The table whose grid has the focus (or the main window's table).</summary>
        Public ReadOnly Property CurrentTable As Table
            Get
                Return Host.CurrentTable
            End Get
        End Property

        Public WriteOnly Property MainTable As Table
            Set(value As Table)
                Host.MainForm.ShowTable(value)
            End Set
        End Property

        Public Function Execute(name As String, ParamArray args() As Object) As Object
            Return Host.Functions.Execute(name, args)
        End Function

        ''' <summary>An image of the project's image folder, by file name or full path.</summary>
        Public Function GetImage(file As String) As System.Drawing.Image
            Dim path = If(System.IO.Path.IsPathRooted(file.Replace("\", "/")), file, ProjectPath & "Images\" & file)
            path = path.Replace("\", "/").Replace("//", "/")
            Return System.Drawing.Image.FromFile(path)
        End Function

        Public Sub ShowHelpWindow(relativePath As String)
            Host.ShowHelp(relativePath)
        End Sub
    End Module

    ''' <summary>The project's global variables.</summary>
    Partial Public Class VarCollection
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _types As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

        Public Sub Add(name As String, type As Type, value As Object)
            _types(name) = type
            Var(name) = value
        End Sub

        Default Public Property Item(name As String) As Object
            Get
                Return Var(name)
            End Get
            Set(value As Object)
                Var(name) = value
            End Set
        End Property

        Public Property Var(name As String) As Object
            Get
                Dim v As Object = Nothing
                _values.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                If _types.ContainsKey(name) AndAlso value IsNot Nothing Then value = CTypeDynamic(value, _types(name))
                _values(name) = value
            End Set
        End Property

        Public Function Contains(name As String) As Boolean
            Return _values.ContainsKey(name)
        End Function
    End Class

    ''' <summary>The project's named functions (the name table of the project definition).</summary>
    Partial Public Class FunctionCollection
        Friend ReadOnly Table As New Dictionary(Of String, Reflection.MethodInfo)(StringComparer.OrdinalIgnoreCase)

        Public Function Execute(name As String, ParamArray args() As Object) As Object
            Dim m As Reflection.MethodInfo = Nothing
            If Not Table.TryGetValue(name, m) Then Throw New ArgumentException("没有名为[" & name & "]的函数")
            Try
                Return m.Invoke(Nothing, New Object() {args})
            Catch ex As Reflection.TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function

        Public Function Contains(name As String) As Boolean
            Return Table.ContainsKey(name)
        End Function
    End Class

    Partial Public Class FileSystem
        Public Function FileExists(path As String) As Boolean
            Return System.IO.File.Exists(path)
        End Function

        Public Sub WriteAllText(path As String, text As String, append As Boolean)
            WriteAllText(path, text, append, New System.Text.UTF8Encoding(False))
        End Sub

        Public Sub WriteAllText(path As String, text As String, append As Boolean, encoding As System.Text.Encoding)
            Dim dir = System.IO.Path.GetDirectoryName(path)
            If dir <> "" Then System.IO.Directory.CreateDirectory(dir)
            If append Then
                System.IO.File.AppendAllText(path, text, encoding)
            Else
                System.IO.File.WriteAllText(path, text, encoding)
            End If
        End Sub
    End Class

    Partial Public Class Rand
        Private Shared ReadOnly _random As New Random()
        Private Const Letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Public Shared Function NextString(length As Integer) As String
            Dim chars(length - 1) As Char
            For i = 0 To length - 1
                chars(i) = Letters(_random.Next(Letters.Length))
            Next
            Return New String(chars)
        End Function
    End Class

    ''' <summary>Opens a file or URL with the program the desktop associates with it.</summary>
    Partial Public Class Process
        Public Property FileName As String
        Public Property File As String
            Get
                Return FileName
            End Get
            Set(value As String)
                FileName = value
            End Set
        End Property

        Public Sub Open(fileOrUrl As String)
            FileName = fileOrUrl
        End Sub

        Public Sub Start()
            Host.Shell(FileName)
        End Sub
    End Class

    Partial Public Class SystemInfo
        Public ReadOnly Property ScreenWidth As Integer
            Get
                Return Screen.PrimaryScreen.Bounds.Width
            End Get
        End Property
        Public ReadOnly Property ScreenHeight As Integer
            Get
                Return Screen.PrimaryScreen.Bounds.Height
            End Get
        End Property
    End Class

    Partial Public Class SystemCommands
        Public ReadOnly Property Project As New ProjectCommands()
    End Class

    Partial Public Class ProjectCommands
        ''' <summary>Shows the project's own menu (the project's tables and forms).</summary>
        Public Sub OpenUserMenu()
            Host.MainForm.ShowUserMenu(True)
        End Sub
        ''' <summary>Shows the host's own menu.</summary>
        Public Sub OpenSystemMenu()
            Host.MainForm.ShowUserMenu(False)
        End Sub
        Public Sub [Exit]()
            Host.ExitProgram()
        End Sub
    End Class

    Partial Public Class AppMenu
        Public ReadOnly Property BottomItems As New List(Of Object)
        Public ReadOnly Property RightItems As New List(Of Object)
        Public Property DropdownWidth As Integer
        Public Property Visible As Boolean = True
    End Class

    Partial Public Class QuickAccessToolbar
        Public Property Visible As Boolean = True
    End Class

    Partial Public Class ChineseFunctions
        ''' <summary>
        ''' The initialsOnly argument is ignored in this stub and the initials always come back,
        ''' whereas in the host a False value gives the full pinyin instead.
        ''' </summary>
        Public Function GetPY(text As String, initialsOnly As Boolean) As String
            Return Pinyin.Initials(text)
        End Function
    End Class
End Namespace

Namespace Foxtable.RibbonMenu
    Partial Public Class StatusBar
        Public Shared Property Message3 As String
            Get
                Return Host.MainForm.StatusMessage
            End Get
            Set(value As String)
                Host.MainForm.StatusMessage = value
            End Set
        End Property
    End Class

    Partial Public Class ContextMenuCollection
        Implements IEnumerable(Of ContextMenu)
        Friend ReadOnly List As New List(Of ContextMenu)
        Default Public ReadOnly Property Item(name As String) As ContextMenu
            Get
                Return List.Find(Function(m) m.Name = name)
            End Get
        End Property
        Public ReadOnly Property Items(name As String) As ContextMenu
            Get
                Return Item(name)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ContextMenu) Implements IEnumerable(Of ContextMenu).GetEnumerator
            Return List.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A context menu of the project, shown by the code on a control.</summary>
    Partial Public Class ContextMenu
        Public ReadOnly Property Name As String
        Friend ReadOnly Strip As New ContextMenuStrip()
        Sub New(name As String, items As IEnumerable(Of String))
            Me.Name = name
            For Each i In items
                Strip.Items.Add(New ToolStripMenuItem(i) With {.Name = i})
            Next
        End Sub
        Public ReadOnly Property Items(name As String) As ContextCommand
            Get
                Return New ContextCommand(DirectCast(Strip.Items(name), ToolStripMenuItem))
            End Get
        End Property
        Public Sub Show(control As Object, x As Integer, y As Integer)
            Dim c As Control = If(TypeOf control Is Control, DirectCast(control, Control), control.BaseControl)
            ShownOn = TryCast(control, WinForm.Control)
            Strip.Show(c, New System.Drawing.Point(x, y))
        End Sub
    End Class

    Partial Public Class ContextCommand
        Friend ReadOnly Item As ToolStripMenuItem
        Sub New(item As ToolStripMenuItem)
            Me.Item = item
        End Sub
        Public Property Enabled As Boolean
            Get
                Return Item.Enabled
            End Get
            Set(value As Boolean)
                Item.Enabled = value
            End Set
        End Property
    End Class
End Namespace

Namespace Foxtable.Data
End Namespace
Namespace Foxtable.DL
End Namespace
Namespace Foxtable.IO
End Namespace
Namespace Foxtable.[Event]
End Namespace
Namespace Foxtable.[Lib]
End Namespace
Namespace Foxtable.UserFunction
End Namespace
Namespace Foxtable.Print
End Namespace
