' Stand-in for the scheduler's console: a main window whose Tools menu holds the plug-in's entry,
' on an in-memory scheduler, doing the console's part and no more.
Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.TaskSchedulerImport
Imports RenroTia.adTempus.UIShared

Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Dim scheduler As New Scheduler()
        Dim menuContext As New MenuItemContext(New ClientContext(scheduler.NewDataContext()))
        Dim plugin As IConsoleToolPlugin = New TaskSchedulerImportPlugin()

        Dim mainWindow As New Form With {.Text = "Console", .Size = New Drawing.Size(1100, 760)}
        Dim menu As New MenuStrip()
        Dim tools As New ToolStripMenuItem("&Tools")
        Dim entry As New ToolStripMenuItem("&Import Windows Scheduled Tasks...")
        tools.DropDownItems.Add(entry)
        menu.Items.Add(tools)
        mainWindow.Controls.Add(menu)
        mainWindow.MainMenuStrip = menu

        AddHandler tools.DropDownOpening, Sub()
                                              Dim display As MenuDisplayOption = plugin.GetDisplayOption(menuContext)
                                              entry.Visible = display <> MenuDisplayOption.Hide
                                              entry.Enabled = display = MenuDisplayOption.Enable
                                          End Sub
        AddHandler entry.Click, Sub() plugin.MenuSelected(menuContext, mainWindow)

        Application.Run(mainWindow)
    End Sub
End Module
