Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.UIShared

Public Class PluginTests
    <Fact>
    Public Sub MenuEntryIsHiddenWithoutAClientContext()
        ' Without a client context the menu entry is hidden, and with one it is enabled. ShowModal
        ' is False even though MenuSelected opens the window as a modal dialog itself.
        Dim plugin As New TaskSchedulerImportPlugin()
        Dim context As New ClientContext(New Scheduler().NewDataContext())

        Assert.Equal(MenuDisplayOption.Hide, plugin.GetDisplayOption(New MenuItemContext(Nothing)))
        Assert.Equal(MenuDisplayOption.Enable, plugin.GetDisplayOption(New MenuItemContext(context)))
        Assert.False(plugin.ShowModal)
    End Sub

    <Fact>
    Public Sub MenuSelectedShowsTheWindowAsADialogCentredOnTheConsole()
        Dim scheduler As New Scheduler()
        Dim menuContext As New MenuItemContext(New ClientContext(scheduler.NewDataContext()))
        Dim shown As Form = Nothing
        Dim modal As Boolean = False
        Dim centre As Drawing.Point

        ' The console form is placed manually, so the expected centre is known in advance.
        Using console As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(100, 80), .Size = New Drawing.Size(1000, 700)}
            console.Show()
            Ui.Pump(100)
            ' Answering Cancel closes the dialog so that MenuSelected returns. Meanwhile inspect
            ' captures the form, its modal state and its centre while it is still open.
            Ui.AnswerDialogs(Sub() Call New TaskSchedulerImportPlugin().MenuSelected(menuContext, console), DialogResult.Cancel,
                             Sub(dialog)
                                 shown = dialog
                                 modal = dialog.Modal
                                 centre = New Drawing.Point(dialog.Left + dialog.Width \ 2, dialog.Top + dialog.Height \ 2)
                             End Sub)
        End Using

        Assert.IsType(Of JobImportWindow)(shown)
        Assert.True(modal)
        ' Worked example: 100 + 1000 \ 2 = 600 and 80 + 700 \ 2 = 430, the console's centre, so
        ' the dialog is centred on the console.
        Assert.Equal(New Drawing.Point(600, 430), centre)
    End Sub
End Class
