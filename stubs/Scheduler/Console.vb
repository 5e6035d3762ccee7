' Stand-in for the scheduler's console libraries (RenroTia.adTempus.UI and .UIShared) and the
' internal utility library: the plug-in interface, the contexts that the console hands in, and
' plain Windows Forms dialogs in place of the console's own.
Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.Shared
Imports RenroTia.adTempus.UIShared

Namespace UIShared
    Public Enum MenuDisplayOption
        Hide
        Enable
    End Enum

    Public Interface IConsoleToolPlugin
        Function GetDisplayOption(ByVal context As IMenuItemContext) As MenuDisplayOption
        Sub MenuSelected(ByVal context As IMenuItemContext, ByVal parentForm As Form)
        ReadOnly Property ShowModal As Boolean
    End Interface

    Public Interface IMenuItemContext
        ReadOnly Property Context As ClientContext
    End Interface

    Public Class ClientContext
        Public ReadOnly Property DataContext As DataContext

        Public Sub New(ByVal dataContext As DataContext)
            Me.DataContext = dataContext
        End Sub
    End Class

    ''' <summary>
    ''' The context of a console menu entry, handed to the plug-in.
    ''' </summary>
    Public Class MenuItemContext
        Implements IMenuItemContext

        Public ReadOnly Property Context As ClientContext Implements IMenuItemContext.Context

        Public Sub New(ByVal context As ClientContext)
            Me.Context = context
        End Sub
    End Class
End Namespace

Namespace UI
    Public Module UI_Utilities
        Public Sub CenterForm(ByVal form As Form, ByVal parent As Form)
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Drawing.Point(parent.Left + (parent.Width - form.Width) \ 2, parent.Top + (parent.Height - form.Height) \ 2)
        End Sub
    End Module

    Public Module ErrorHandling
        Public Sub ShowMessages(ByVal messages As MessageCollection, ByVal owner As IWin32Window)
            MessageBox.Show(owner, messages.ToString(Message.FormatOptions.Multiline), "Messages", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

        Public Sub ShowMessage(ByVal message As Message, ByVal owner As IWin32Window)
            MessageBox.Show(owner, message.Text, "Message", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub
    End Module

    Public Module ObjectEditor
        ''' <summary>
        ''' A modal dialog with a property grid on the object, whose changes apply to it at once.
        ''' The stand-in ignores the options that the console's editor takes.
        ''' </summary>
        Public Sub EditObject(ByVal context As ClientContext, ByVal owner As IWin32Window, ByVal target As Object, ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean, ByVal option4 As Object)
            Using editor As New Form With {.Text = "Object Editor", .Size = New Drawing.Size(480, 560), .StartPosition = FormStartPosition.CenterParent}
                editor.Controls.Add(New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = target})
                editor.ShowDialog(owner)
            End Using
        End Sub
    End Module
End Namespace

Namespace Internal
    Public Module Utility
        ''' <summary>
        ''' "DOMAIN\user" gives DOMAIN and user; a name without a backslash gives an empty domain.
        ''' </summary>
        Public Sub SplitUserName(ByVal name As String, ByRef domain As String, ByRef user As String)
            Dim slash As Integer = name.IndexOf("\"c)
            domain = If(slash < 0, "", name.Substring(0, slash))
            user = name.Substring(slash + 1)
        End Sub
    End Module
End Namespace
