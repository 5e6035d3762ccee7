' Adds a task scheduler import command to the console's tool menu. The command is hidden when the
' menu context has no context object. Choosing it opens an import window centered on the parent
' form.
Imports RenroTia.adTempus.UIShared

Public Class TaskSchedulerImportPlugin
    Implements IConsoleToolPlugin

    Public Function GetDisplayOption(ByVal context As IMenuItemContext) As MenuDisplayOption Implements IConsoleToolPlugin.GetDisplayOption
        If context.Context Is Nothing Then Return MenuDisplayOption.Hide
        Return MenuDisplayOption.Enable
    End Function

    Public Sub MenuSelected(ByVal context As IMenuItemContext, ByVal parentForm As System.Windows.Forms.Form) Implements IConsoleToolPlugin.MenuSelected
        ' context.Context is used without a check here, relying on GetDisplayOption having hidden
        ' the item when it is Nothing.
        Dim aWindow As New JobImportWindow(context.Context, context.Context.DataContext.Scheduler)
        UI.UI_Utilities.CenterForm(aWindow, parentForm)
        aWindow.ShowDialog()
        ' ShowDialog returns only after the window closes, so the window is disposed once it is no
        ' longer in use.
        aWindow.Dispose()
    End Sub

    Public ReadOnly Property ShowModal As Boolean Implements IConsoleToolPlugin.ShowModal
        Get
            Return False
        End Get
    End Property
End Class
