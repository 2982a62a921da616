' Stand-in for the host's context-menu commands: an item of a project menu (project.xml <Item name Click>) runs
' the handler its definition names, for the control the menu was last shown on.
Namespace Foxtable.RibbonMenu

    Partial Public Class ContextMenu
        ''' <summary>The Foxtable control the menu was last shown on (Nothing for a plain WinForms control).</summary>
        Friend ShownOn As WinForm.Control

        ''' <summary>Hooks each item of the menu's definition that names a handler.</summary>
        Friend Sub HookItems(def As XElement)
            For Each i In def.Elements("Item").Where(Function(x) x.@Click IsNot Nothing)
                Dim handler = i.@Click
                AddHandler Strip.Items(i.@name).Click,
                    Sub() Host.RaiseHandler(handler, New ControlEventArgs(ShownOn?.Form, ShownOn))
            Next
        End Sub
    End Class
End Namespace
