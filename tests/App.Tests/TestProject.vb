''' <summary>Opens a copy of project/ once, through the host, as the program's start does.</summary>
Public Module TestProject
    Private _opened As Boolean

    Public Sub Open()
        If _opened Then Return
        _opened = True
        Environment.SetEnvironmentVariable("FOXTABLE_NO_SHELL", "1")
        ' Mono's file dialogs start in the desktop folder and refuse to answer while it is missing.
        IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Dim dir = IO.Path.GetDirectoryName(GetType(TestProject).Assembly.Location)
        While Not IO.File.Exists(IO.Path.Combine(dir, "project", "project.xml"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Dim copy = IO.Path.Combine(IO.Path.GetTempPath(), "project-" & Guid.NewGuid().ToString("N"))
        CopyFolder(IO.Path.Combine(dir, "project"), copy)
        Host.Open(copy)
    End Sub

    ''' <summary>Raises a control's event as the mouse or keyboard does, through its protected On… method.</summary>
    Public Sub Raise(c As System.Windows.Forms.Control, onMethod As String, e As EventArgs)
        c.GetType().GetMethod(onMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, New Object() {e})
    End Sub

    ''' <summary>Whether a click on the middle of a control reaches it: it lies inside its container and no sibling lies over it.</summary>
    Public Function Reachable(c As System.Windows.Forms.Control) As Boolean
        Dim p As New Drawing.Point(c.Left + c.Width \ 2, c.Top + c.Height \ 2)
        Return c.Parent.ClientRectangle.Contains(p) AndAlso c.Parent.GetChildAtPoint(p) Is c
    End Function

    Private Sub CopyFolder(source As String, target As String)
        IO.Directory.CreateDirectory(target)
        For Each f In IO.Directory.GetFiles(source)
            If Not f.EndsWith(".db") AndAlso Not f.EndsWith(".mdb") Then IO.File.Copy(f, IO.Path.Combine(target, IO.Path.GetFileName(f)))
        Next
        For Each d In IO.Directory.GetDirectories(source)
            CopyFolder(d, IO.Path.Combine(target, IO.Path.GetFileName(d)))
        Next
    End Sub
End Module
