Imports System.Reflection
Imports System.Threading
Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.Shared
Imports RenroTia.adTempus.UIShared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives JobImportWindow as its user does, on the sample task store of the Task Scheduler
''' stand-in, and answers the dialogs that it opens.
''' </summary>
Friend Module Ui
    Sub New()
        Environment.SetEnvironmentVariable("TASKSCHEDULER_ROOT", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tasks"))
    End Sub

    Public Function Open(ByVal scheduler As Scheduler, Optional ByVal withContext As Boolean = True) As JobImportWindow
        ' The worker reports back through this context, as it does in the console.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim window As New JobImportWindow(If(withContext, New ClientContext(scheduler.NewDataContext()), Nothing), scheduler)
        window.Show()
        Pump(100)
        Return window
    End Function

    Public Function RootGroup(ByVal scheduler As Scheduler) As JobGroup
        Return scheduler.NewDataContext().GetObject(WellKnownOIDs.RootGroup)
    End Function

    ''' <summary>
    ''' Reads the local computer's tasks, or the named computer's.
    ''' </summary>
    Public Sub Read(ByVal window As JobImportWindow, Optional ByVal computer As String = Nothing, Optional ByVal userId As String = "")
        window.TabControl1.SelectedTab = window.tabSource
        window.rbLocalComputer.Checked = computer Is Nothing
        window.rbRemoteComputer.Checked = computer IsNot Nothing
        window.targetComputerName.Text = computer
        window.connectUserId.Text = userId
        window.btnReadTasks.PerformClick()
        Pump(100)
    End Sub

    ''' <summary>
    ''' Checks the named tasks alone (with none named, leaves the checks as they are), clicks
    ''' Import, and waits for the worker; returns the listed jobs.
    ''' </summary>
    Public Function Import(ByVal window As JobImportWindow, ByVal ParamArray names As String()) As List(Of JobListItem)
        For i As Integer = 0 To window.taskList.Items.Count - 1
            If names.Length > 0 Then window.taskList.SetItemChecked(i, names.Contains(window.taskList.Items(i).ToString()))
        Next
        window.TabControl1.SelectedTab = window.tabImport
        Dim logged As Integer = window.outputBox.TextLength
        window.btnImport.PerformClick()
        Dim deadline As Date = Now.AddSeconds(30)
        Do Until Now > deadline OrElse window.outputBox.Text.Substring(logged).Contains("processed") OrElse window.outputBox.Text.Substring(logged).Contains("No jobs imported")
            Pump(10)
        Loop
        Pump(300)
        Return window.importedJobsList.DataSource
    End Function

    Public Function Job(ByVal items As List(Of JobListItem), ByVal name As String) As Job
        Return items.Single(Function(i) i.Job.Name = name).Job
    End Function

    Public Sub Pump(ByVal milliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While Now < until
    End Sub

    Public Sub Click(ByVal link As LinkLabel)
        Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
    End Sub

    ''' <summary>
    ''' Calls a control's protected event method, as a mouse click on it does.
    ''' </summary>
    Public Sub Raise(ByVal control As Control, ByVal method As String, ByVal args As EventArgs)
        control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {args})
    End Sub

    ''' <summary>
    ''' Runs the action while a timer answers each modal dialog that opens: it is recorded as
    ''' "caption: message", handed to inspect, and closed with the answer.
    ''' </summary>
    Public Function AnswerDialogs(ByVal action As Action, ByVal answer As DialogResult, Optional ByVal inspect As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.DialogResult = DialogResult.None).ToList()
                                           Dim message As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           seen.Add(dialog.Text + ": " + CStr(message?.GetValue(dialog)))
                                           inspect?.Invoke(dialog)
                                           If dialog.DialogResult = DialogResult.None Then dialog.DialogResult = answer
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function
End Module
