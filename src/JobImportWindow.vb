' Imports Windows Task Scheduler tasks as scheduler jobs in three steps on three tabs. Reading
' lists the tasks outside the "Microsoft\" folder on the local or a remote computer. Importing
' converts the checked tasks on a background worker. Saving writes the imported jobs that are
' still selected. Every group, credential profile, recipient, trigger, step and response built
' during conversion comes from the DataContext that ImportJobs creates and from the per-run
' caches, so read, import and save must happen in that order. Progress, warnings and errors go to
' a text log, which can be saved to a file.
Option Compare Text

Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.Shared
Imports RenroTia.adTempus.Client.Collections
Imports RenroTia.adTempus.UI
Imports Microsoft.Win32.TaskScheduler
Imports System.IO
Imports RenroTia.adTempus.UIShared

Public Class JobImportWindow
    ''' <summary>
    ''' 23 hours 59 minutes (1439 minutes). NewTimeCriterion uses it as the end of an interval
    ''' window when the repetition lasts 24 hours or more, or has no end (a duration of zero), so the
    ''' window stays one minute short of a full day; a start of 08:00 ends at 07:59 the next day.
    ''' </summary>
    Private Shared ReadOnly MaxDuration As TimeSpan = TimeSpan.FromMinutes((24 * 60) - 1)
    ''' <summary>
    ''' Connection from which ImportJobs opens a new DataContext on each run.
    ''' </summary>
    Private Scheduler As Client.Scheduler
    ''' <summary>
    ''' Owns every object the conversion creates and every job the save step writes. It is replaced
    ''' on each import and disposed by Disconnect.
    ''' </summary>
    Private DataContext As DataContext
    ''' <summary>
    ''' Connection settings are copied from the form when tasks are read. LoadService uses these
    ''' copies then and again on the import worker, so edits to the connection fields take effect
    ''' only after tasks are read again. An empty server name targets the local computer.
    ''' </summary>
    Private taskServerName As String = ""
    Private taskServerUid As String = ""
    Private taskServerPassword As String = ""
    ''' <summary>
    ''' Full names of the checked tasks, collected on the UI thread so the worker never touches the
    ''' list box.
    ''' </summary>
    Private tasksToImport As New List(Of String)
    ''' <summary>
    ''' These caches are keyed case-insensitively, so tasks that name the same address, folder or
    ''' account in different case share one object within an import. Disconnect and each new import
    ''' clear them together with the DataContext their objects belong to.
    ''' </summary>
    Private seenRecipients As New Dictionary(Of String, NotificationIndividual)(StringComparer.OrdinalIgnoreCase)
    Private seenGroups As New Dictionary(Of String, JobGroup)(System.StringComparer.OrdinalIgnoreCase)
    Private seenCredentials As New Dictionary(Of String, CredentialProfile)(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Jobs built by the last import. The save step and the results grid both work from this list.
    ''' </summary>
    Private createdJobs As New List(Of JobListItem)
    Private ClientContext As ClientContext
    ''' <summary>
    ''' Set by ImportJobs on the worker thread and read by RunWorkerCompleted once the worker has
    ''' finished.
    ''' </summary>
    Private importSuccess As Boolean = False

    ''' <summary>
    ''' The context may be Nothing; the grid's edit button checks for that before opening an editor.
    ''' </summary>
    Public Sub New(ByVal context As ClientContext, ByVal connection As Client.Scheduler)
        MyBase.New()
        'This call is required by the windows form
        Me.InitializeComponent()
        'Add any initialization after this line
        Me.ClientContext = context
        Me.Scheduler = connection
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Turned off so the grid shows only its designed columns instead of one column per
        ' JobListItem property.
        Me.importedJobsList.AutoGenerateColumns = False
    End Sub

    ''' <summary>
    ''' Resets the window to its unread state: clears the log, caches, results grid and task list,
    ''' then disposes the data context. Any exception during the reset is discarded, so closing the
    ''' form or re-reading tasks always continues.
    ''' </summary>
    Private Sub Disconnect()
        Try
            outputBox.Text = ""
            seenRecipients.Clear()
            seenGroups.Clear()
            seenCredentials.Clear()
            createdJobs.Clear()
            Me.importedJobsList.DataSource = Nothing
            taskList.Items.Clear()

            If DataContext IsNot Nothing Then
                DataContext.Dispose()
                DataContext = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnReadTasks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadTasks.Click
        Try
            Utility.ShowHourglass(True)

            ' Clears the previous read and import before a different computer or account may be
            ' used.
            Disconnect()

            If Me.rbLocalComputer.Checked Then
                taskServerName = ""
            ElseIf Me.rbRemoteComputer.Checked Then
                taskServerName = Me.targetComputerName.Text
            End If
            taskServerUid = Me.connectUserId.Text
            taskServerPassword = Me.connectPassword.Text

            ' The service is disposed at the end of the listing; ImportJobs opens its own from the
            ' same saved settings.
            Using ts As TaskService = LoadService()
                If ts Is Nothing Then Exit Sub

                ' Display all tasks
                For Each clsTask As Microsoft.Win32.TaskScheduler.Task In ts.AllTasks()
                    Dim ti As New TaskListItem(clsTask)

                    ' Do not show Windows tasks
                    If Not ti.FullName.StartsWith("Microsoft\") Then
                        taskList.Items.Add(ti)
                    End If
                Next clsTask
            End Using

            ' Every listed task starts out checked, so Import converts all of them unless the user
            ' unchecks some.
            SelectAllTasks(True)

            GoToPage(Me.tabImport)

        Catch ex As Exception
            ShowError(ex)
        End Try

        Utility.ShowHourglass(False)
    End Sub

    Private Function LoadService() As TaskService
        Dim targetUid As String = ""
        Dim targetDomain As String = ""

        Internal.Utility.SplitUserName(taskServerUid, targetDomain, targetUid)

        Return New TaskService(taskServerName, targetUid, targetDomain, taskServerPassword, False)
    End Function

    Private Sub GoToPage(page As TabPage)
        Me.TabControl1.SelectedTab = page
    End Sub

#Region "Error/message output"
    ''' <summary>
    ''' The three ShowError overloads all end in a warning message box. The exception forms add only
    ''' the exception's message text.
    ''' </summary>
    Private Sub ShowError(ByVal msg As String, ByVal ex As Exception)
        ShowError(String.Format("{0}: {1}", msg, ex.Message))
    End Sub

    Private Sub ShowError(ByVal ex As Exception)
        ShowError(ex.Message)
    End Sub

    Private Sub ShowError(ByVal msg As String)
        MessageBox.Show(msg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub LogError(ByVal msg As String, ByVal ex As Exception)
        LogError(String.Format("{0}: {1}", msg, ex.Message))
    End Sub

    Private Sub LogError(ByVal msg As String)
        LogMessage("ERROR: " + msg)
    End Sub

    ''' <summary>
    ''' The two spaces pad "WARN:" to the width of "ERROR:", so messages line up in the log.
    ''' </summary>
    Private Sub LogWarning(ByVal msg As String)
        LogMessage("WARN:  " + msg)
    End Sub

    Private Sub LogMessage(ByVal msg As String)
        ' Logging is called from the import worker. Invoke re-runs the call on the UI thread and
        ' blocks the worker until the text has been appended.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() Me.LogMessage(msg)))
            Exit Sub
        End If

        outputBox.AppendText(msg + Environment.NewLine)
    End Sub
#End Region

    Private Sub btnImport_Click(sender As System.Object, e As System.EventArgs) Handles btnImport.Click
        Me.tasksToImport.Clear()

        ' Only entries that are TaskListItem objects contribute a task name; their full names are
        ' used later to fetch each task again.
        For Each item As Object In taskList.CheckedItems
            Dim taskItem As TaskListItem = TryCast(item, TaskListItem)
            If taskItem IsNot Nothing Then
                tasksToImport.Add(taskItem.FullName)
            End If
        Next

        ' A new run starts from a new context, so nothing built or cached by the last one is kept.
        Me.importedJobsList.DataSource = Nothing
        createdJobs.Clear()
        seenRecipients.Clear()
        seenGroups.Clear()
        seenCredentials.Clear()
        If DataContext IsNot Nothing Then DataContext.Dispose()

        Me.importSuccess = False
        ' The conversion runs on a worker thread so the form stays responsive. RunWorkerCompleted
        ' is raised after DoWork ends, so it sees the final importSuccess and createdJobs.
        Dim backgroundWorker = New System.ComponentModel.BackgroundWorker()
        AddHandler backgroundWorker.DoWork, Sub() ImportJobs()
        AddHandler backgroundWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted
        backgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub JobImportWindow_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Me.Disconnect()
    End Sub

#Region "Import Tasks"
    ''' <summary>
    ''' On success, binds the grid to the created jobs and moves to the save tab. e.Error is set
    ''' only when ImportJobs itself threw; per-task failures are caught and logged inside
    ''' ConvertJob.
    ''' </summary>
    Public Sub RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If (Me.importSuccess) Then
            btnSaveJobs.Enabled = True
            importedJobsList.DataSource = Me.createdJobs
            GoToPage(tabSave)
        Else
            btnSaveJobs.Enabled = False
            If e.Error IsNot Nothing Then ShowError("Import failed", e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Creates a fresh DataContext and reopens the task service. Each selected task is then fetched
    ''' by full name and converted; a task that has vanished since it was listed is only warned
    ''' about. Success means at least one job was created.
    ''' </summary>
    Private Sub ImportJobs()
        Me.DataContext = Me.Scheduler.NewDataContext

        Using taskSvc As TaskService = Me.LoadService

            For Each taskFullName As String In Me.tasksToImport
                Dim winTask As Microsoft.Win32.TaskScheduler.Task = taskSvc.GetTask(taskFullName)

                If winTask Is Nothing Then
                    LogWarning("Task not found: " + taskFullName)
                    Continue For
                End If

                Dim job As Client.Job = ConvertJob(winTask)
                If job IsNot Nothing Then
                    createdJobs.Add(New JobListItem(job))
                End If
            Next

        End Using

        If (createdJobs.Count > 0) Then
            LogMessage("Selected jobs processed. Review and save imported jobs")
            Me.importSuccess = True
        Else
            LogMessage("No jobs imported")
            Me.importSuccess = False
        End If
    End Sub

    ''' <summary>
    ''' Fetches the group's jobs and compares names case-insensitively. A task named "Backup" is
    ''' skipped when a job "backup" already exists in the target group.
    ''' </summary>
    Private Function JobExists(group As JobGroup, jobName As String) As Boolean
        Return group.GetJobs(ObjectFetchOptions.Simple, False).FirstOrDefault(Function(x) x.Name.Equals(jobName, StringComparison.OrdinalIgnoreCase)) IsNot Nothing
    End Function

    Private Function ConvertJob(winTask As Microsoft.Win32.TaskScheduler.Task) As Client.Job
        Try
            LogMessage("Converting job " + Utility.FullyQualifiedTaskName(winTask))
            Dim adtGroup As JobGroup
            ' A task with no folder goes into the root group. Otherwise the folder path is mapped,
            ' and if necessary created, by GetGroup.
            If winTask.Folder Is Nothing Then
                adtGroup = DataContext.GetObject(WellKnownOIDs.RootGroup)
            Else
                adtGroup = GetGroup(winTask.Folder)
            End If

            ' The duplicate check runs before anything is created, so a skipped task leaves no
            ' partial job behind.
            If (Me.JobExists(adtGroup, winTask.Name)) Then
                LogWarning("Job already exists in adTempus. Not converting again.")
                Return Nothing
            End If

            Dim adtJob As Client.Job = adtGroup.NewJob
            adtJob.Name = winTask.Name
            If winTask.Definition.RegistrationInfo IsNot Nothing Then
                adtJob.Description = winTask.Definition.RegistrationInfo.Description
            End If
            ' The principal's account becomes a credential profile. An empty account gives
            ' Nothing, which only produces the warning.
            adtJob.Credentials = GetCredentials(winTask.Definition.Principal.Account)
            If adtJob.Credentials Is Nothing Then LogWarning("Cannot identify user")

            For Each winTrigger As Microsoft.Win32.TaskScheduler.Trigger In winTask.Definition.Triggers
                Dim adtTrigger As Client.Trigger = ConvertTrigger(winTask, winTrigger)
                If (adtTrigger IsNot Nothing) Then
                    adtJob.Triggers.Add(adtTrigger)
                End If
            Next

            For Each action As Microsoft.Win32.TaskScheduler.Action In winTask.Definition.Actions
                Dim jobStep As Client.JobStep = ConvertAction(winTask, action)
                If (jobStep IsNot Nothing) Then
                    adtJob.Steps.Add(jobStep)
                End If
            Next

            ' A disabled task becomes a pending hold. An enabled task that refuses on-demand start
            ' becomes a permanent hold. Every other task gets no hold.
            If (Not winTask.Enabled) Then
                adtJob.HoldType = [Shared].HoldType.HoldPending
            ElseIf (Not winTask.Definition.Settings.AllowDemandStart) Then
                adtJob.HoldType = [Shared].HoldType.HoldForEver
            Else
                adtJob.HoldType = [Shared].HoldType.None
            End If

            If (winTask.Definition.Principal.RunLevel = TaskRunLevel.Highest) Then
                adtJob.RunElevated = True
            End If

            adtJob.UserInteractionMode = UserInteractionMode.FullyInteractive

            ' Maps the task's instance policy to already-running behaviour; any other policy is
            ' logged and leaves the job's default.
            Dim multipleInstances As TaskInstancesPolicy = winTask.Definition.Settings.MultipleInstances
            If (multipleInstances = TaskInstancesPolicy.Parallel) Then
                adtJob.AlreadyRunningBehavior = AlreadyRunningBehavior.AllowSimultaneousExecution
            ElseIf (multipleInstances = TaskInstancesPolicy.IgnoreNew) Then
                adtJob.AlreadyRunningBehavior = AlreadyRunningBehavior.Skip
            ElseIf (multipleInstances = TaskInstancesPolicy.Queue) Then
                adtJob.AlreadyRunningBehavior = AlreadyRunningBehavior.WaitForStart
                ' 24 hours converts to 1440 minutes.
                adtJob.WaitStartLimit = CInt(TimeSpan.FromHours(24).TotalMinutes) 'In the task scheduler this is not configurable, so we just allow up to 24 hours
                LogMessage("Wait start limit set to 24 hours")
            Else
                LogError("Unsupported multiple instance setting: " + winTask.Definition.Settings.MultipleInstances.ToString())
            End If

            ' A task set to start when available becomes a job that runs schedules it has missed.
            If (winTask.Definition.Settings.StartWhenAvailable) Then
                adtJob.RestartOptions = RestartOptions.RunIfMissed
            End If

            ' A restart count of zero means no retry response is added.
            If (winTask.Definition.Settings.RestartCount > 0) Then
                Me.ConfigureRestart(winTask, adtJob)
            End If

            LogMessage("Imported")
            Return adtJob
        Catch ex As Exception
            LogError("Could not convert task " + winTask.Name, ex)
            Return Nothing
        Finally
            ' Runs on every path, including the early return for an existing job, so each task's
            ' log ends with a separator.
            LogMessage("----------------------------------------")
        End Try
    End Function

    ''' <summary>
    ''' Adds a job-level response: a job exception restarts the step, waiting RestartInterval in
    ''' seconds, up to RestartCount times. A 5-minute interval with count 3 gives RestartDelay 300
    ''' and RetryLimit 3.
    ''' </summary>
    Private Sub ConfigureRestart(winTask As Microsoft.Win32.TaskScheduler.Task, job As Job)
        Dim response As Client.Response = DataContext.CreateObject(ClassID.Response)
        Dim jca As JobControlAction = DataContext.CreateObject(ClassID.JobControlAction)
        Dim responseEvent As ResponseEvent = DataContext.CreateObject(ClassID.ResponseEvent)

        responseEvent.Event = [Shared].JobEvent.JobException

        response.Events.Add(responseEvent)

        jca.ControlType = [Shared].JobControlActionType.RestartStep
        jca.RestartDelay = CInt(winTask.Definition.Settings.RestartInterval.TotalSeconds)
        jca.RetryLimit = winTask.Definition.Settings.RestartCount

        response.Actions.Add(jca)

        job.Responses.Add(response)
    End Sub

    ''' <summary>
    ''' Adds a step-level response that ends the step once it has been running longer than the
    ''' task's execution time limit. A 2-hour limit gives a duration threshold of 7200 seconds.
    ''' </summary>
    Private Sub ConfigureTimeLimit(ByVal winTask As Microsoft.Win32.TaskScheduler.Task, ByVal jobStep As Client.JobStep)
        Dim response As Client.Response = DataContext.CreateObject(ClassID.Response)
        Dim jca As JobControlAction = DataContext.CreateObject(ClassID.JobControlAction)
        Dim responseEvent As ResponseEvent = DataContext.CreateObject(ClassID.ResponseEvent)

        responseEvent.Event = [Shared].JobEvent.StepIsRunning
        responseEvent.ThresholdType = EventThresholdType.Duration 'Task Scheduler apparently only supports duration, not CPU
        responseEvent.Threshold = CInt(winTask.Definition.Settings.ExecutionTimeLimit.TotalSeconds)

        response.Events.Add(responseEvent)

        jca.ControlType = [Shared].JobControlActionType.TerminateStep
        response.Actions.Add(jca)
        jobStep.Responses.Add(response)
    End Sub

    ''' <summary>
    ''' Maps a task folder to a group, creating missing groups. Results are cached under
    ''' folder.ToString, so each folder is resolved once per import.
    ''' </summary>
    Private Function GetGroup(folder As Microsoft.Win32.TaskScheduler.TaskFolder) As JobGroup
        Dim result As JobGroup = Nothing

        ' Convert TaskFolder to a root folder if it is the root
        If seenGroups.TryGetValue(folder.ToString, result) Then

            Return result
        ElseIf folder.Name = "\" OrElse folder.Parent Is Nothing Then
            result = DataContext.GetObject(WellKnownOIDs.RootGroup)
            seenGroups.Add(folder.ToString, result)

            Return result
        Else
            ' Resolves the parent first, recursively. For \A\B the chain is root, then A under
            ' root, then B under A, and each level is found or created before the next.
            Dim parentGroup As JobGroup = GetGroup(folder.Parent)
            Dim children As JobGroupCollection = parentGroup.GetGroups(ObjectFetchOptions.Simple, False)

            For Each result In children
                If result.Name.Equals(folder.Name, StringComparison.OrdinalIgnoreCase) Then
                    seenGroups.Add(folder.ToString, result)

                    Return result
                End If
            Next

            ' A new group is saved at once, not in the save step, so it exists even if none of the
            ' imported jobs are saved later.
            result = parentGroup.NewGroup()
            result.Name = folder.Name
            result.Save()
            seenGroups.Add(folder.ToString, result)

            Return result
        End If
    End Function

#Region "Triggers"
    ''' <summary>
    ''' Supports daily, monthly, monthly day-of-week, one-time and weekly triggers; any other type
    ''' is logged and skipped. The Select Case matches the trigger type to the matching converter,
    ''' whose parameter receives the trigger through an implicit conversion.
    ''' </summary>
    Private Function ConvertTrigger(winTask As Microsoft.Win32.TaskScheduler.Task, winTrigger As Microsoft.Win32.TaskScheduler.Trigger) As Client.Trigger
        Dim result As Client.Trigger = Nothing

        Select Case winTrigger.TriggerType
            Case TaskTriggerType.Daily
                result = ConvertDailyTrigger(winTask, winTrigger)
            Case TaskTriggerType.Monthly
                result = ConvertMonthlyTrigger(winTask, winTrigger)
            Case TaskTriggerType.MonthlyDow
                result = ConvertMonthlyDOWTrigger(winTask, winTrigger)
            Case TaskTriggerType.Time
                result = ConvertTimeTrigger(winTask, winTrigger)
            Case TaskTriggerType.Weekly
                result = ConvertWeeklyTrigger(winTask, winTrigger)
            Case Else
                LogError("Cannot convert trigger " + winTrigger.ToString)
                Return Nothing
        End Select

        If (result Is Nothing) Then
            Return Nothing
        End If

        ' The enabled flag is copied for every supported trigger type, after the type-specific
        ' conversion.
        result.Enabled = winTrigger.Enabled
        Return result
    End Function

    Private Function NewScheduleTrigger() As ScheduleTrigger
        Return DataContext.CreateObject([Shared].ClassID.ScheduleTrigger)
    End Function

    ''' <summary>
    ''' Creates a calendar schedule and attaches it to the trigger when one is given, so callers
    ''' only need to fill in its criteria.
    ''' </summary>
    Private Function NewSchedule(trigger As ScheduleTrigger) As Schedule
        Dim result As Schedule = DataContext.CreateObject([Shared].ClassID.CalendarSchedule)

        If (trigger IsNot Nothing) Then
            trigger.Schedules.Add(result)
        End If

        Return result
    End Function

    Private Function NewDateCriterion(startBoundary As Date, endBoundary As Date) As DateCriterion
        Dim result As DateCriterion = DataContext.CreateObject(ClassID.DateCriterion)
        result.StartDate = startBoundary

        ' An end boundary in year 9000 or later is treated as having no end, so EndDate stays
        ' unset.
        If endBoundary.Year < 9000 Then
            result.EndDate = endBoundary
        End If

        Return result
    End Function

    Private Function NewDaySpecification() As DaySpecification
        Return DataContext.CreateObject(ClassID.DaySpecification)
    End Function

    ''' <summary>
    ''' With a repetition set, the job runs every Interval minutes from the start until start +
    ''' Duration. Example: start 08:00, interval 15 minutes, duration 4 hours gives Interval 15 and
    ''' an EndTime of 12:00. A duration of zero repeats without end, as one of 24 hours does. Without
    ''' a repetition, it runs once at the start time.
    ''' </summary>
    Private Function NewTimeCriterion(startBoundary As Date, repeat As RepetitionPattern, randomDelay As TimeSpan?) As TimeCriterion
        Dim result As TimeCriterion = DataContext.CreateObject(ClassID.TimeCriterion)
        ' Taken only when a repetition pattern exists and is set; otherwise the single start time
        ' is used.
        If (repeat IsNot Nothing AndAlso repeat.IsSet()) Then
            If (repeat.Duration >= TimeSpan.FromHours(24) OrElse repeat.Duration = TimeSpan.Zero) Then
                If (repeat.Duration > TimeSpan.FromHours(24)) Then
                    LogWarning("Time trigger uses a repeat duration of more than 24 hours, which adTempus does not support. Duration will be set to 24 hours.")
                End If
                result.EndTime = startBoundary.Add(MaxDuration)
            Else
                result.EndTime = startBoundary.Add(repeat.Duration)
            End If

            result.CriterionType = TimeCriterionType.TimeInterval
            result.StartTime = startBoundary

            result.IntervalType = [Shared].DayTimeInterval.Minutes
            ' CInt rounds the interval in minutes: an interval of 90 seconds gives 1.5, which
            ' becomes 2.
            result.Interval = CInt(repeat.Interval.TotalMinutes)
        Else
            result.CriterionType = TimeCriterionType.Times
            result.Times.Add(startBoundary)
        End If

        If (randomDelay.HasValue) Then
            ' A random delay becomes a start window in seconds. A 30-minute delay gives
            ' StartWithin 1800; a delay that rounds to zero is ignored.
            Dim delaySeconds As Integer = CInt(randomDelay.Value.TotalSeconds)
            If (delaySeconds > 0) Then
                result.StartWithin = delaySeconds
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs every DaysInterval days from the start boundary, so a value of 2 gives every other day.
    ''' The time of day and any repetition come from NewTimeCriterion.
    ''' </summary>
    Private Function ConvertDailyTrigger(winTask As Microsoft.Win32.TaskScheduler.Task, winTrigger As Microsoft.Win32.TaskScheduler.DailyTrigger) As Client.ScheduleTrigger
        Dim stTrigger As ScheduleTrigger = NewScheduleTrigger()

        Dim schedule As Schedule = NewSchedule(stTrigger)

        Dim dateCriterion As DateCriterion = NewDateCriterion(winTrigger.StartBoundary, winTrigger.EndBoundary)
        dateCriterion.CriterionType = DateCriterionType.DayInterval
        dateCriterion.Interval = winTrigger.DaysInterval
        schedule.DateCriterion = dateCriterion

        schedule.TimeCriterion = NewTimeCriterion(winTrigger.StartBoundary, winTrigger.Repetition, winTrigger.RandomDelay)

        Return stTrigger
    End Function

    ''' <summary>
    ''' Builds a single day specification that combines the selected months, the numbered days and,
    ''' optionally, the last day of the month.
    ''' </summary>
    Private Function ConvertMonthlyTrigger(winTask As Microsoft.Win32.TaskScheduler.Task, winTrigger As Microsoft.Win32.TaskScheduler.MonthlyTrigger) As Client.ScheduleTrigger
        Dim stTrigger As ScheduleTrigger = NewScheduleTrigger()
        Dim schedule As Schedule = NewSchedule(stTrigger)

        Dim dateCriterion As DateCriterion = NewDateCriterion(winTrigger.StartBoundary, winTrigger.EndBoundary)
        dateCriterion.CriterionType = DateCriterionType.SpecificDays

        Dim daySpec As DaySpecification = NewDaySpecification()
        daySpec.SpecificationType = DaySpecificationType.SpecificMonthWeekDay

        Dim months As Integer = winTrigger.MonthsOfYear
        ' Bit i-1 of the months value selects month i. When bits 0 and 2 are reported set, months
        ' 1 and 3 are enabled.
        For i As Integer = 1 To 12
            If [Shared].Bitmask.HasBit(months, i - 1) Then
                daySpec.SetMonth(i, True)
            End If
        Next

        ' Days 1 to 31 that appear in DaysOfMonth are enabled; values outside that range are never
        ' read.
        For i As Integer = 1 To 31
            If winTrigger.DaysOfMonth.Contains(i) Then
                daySpec.SetDay(i, True)
            End If
        Next

        If winTrigger.RunOnLastDayOfMonth Then
            daySpec.LastDayOfMonth = True
        End If

        dateCriterion.Days.Add(daySpec)
        schedule.DateCriterion = dateCriterion

        schedule.TimeCriterion = NewTimeCriterion(winTrigger.StartBoundary, winTrigger.Repetition, winTrigger.RandomDelay)

        Return stTrigger
    End Function

    ''' <summary>
    ''' Adds one specification for each selected weekday. Bit i-1 of the weekday value selects
    ''' weekday i, and each specification carries the given months and week occurrence.
    ''' </summary>
    Private Sub AddDaySpecification(dateCriterion As DateCriterion, monthsOfYear As MonthsOfTheYear, daysOfWeek As DaysOfTheWeek, occurrence As OccurrenceType)
        Dim days As Integer = daysOfWeek
        For i As Integer = 1 To 7
            If Bitmask.HasBit(days, i - 1) Then
                dateCriterion.Days.Add(CreateDaySpecification(monthsOfYear, i, occurrence))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds one weekday-in-a-given-week specification for the selected months. It is called once
    ''' for each weekday and week combination.
    ''' </summary>
    Private Function CreateDaySpecification(monthsOfYear As MonthsOfTheYear, dayOfWeek As Integer, occurrence As OccurrenceType) As DaySpecification
        Dim result As DaySpecification = NewDaySpecification()
        result.SpecificationType = DaySpecificationType.SpecificWeekWeekDay

        Dim months As Integer = monthsOfYear

        For m As Integer = 1 To 12
            If Bitmask.HasBit(months, m - 1) Then
                result.SetMonth(m, True)
            End If
        Next

        result.SetWeekday(dayOfWeek, True)
        result.Occurrence = occurrence

        Return result
    End Function

    ''' <summary>
    ''' Converts "weekday of the Nth week" triggers into day specifications on a SpecificDays date
    ''' criterion.
    ''' </summary>
    Private Function ConvertMonthlyDOWTrigger(winTask As Microsoft.Win32.TaskScheduler.Task, winTrigger As Microsoft.Win32.TaskScheduler.MonthlyDOWTrigger) As Client.ScheduleTrigger
        Dim stTrigger As ScheduleTrigger = NewScheduleTrigger()
        Dim schedule As Schedule = NewSchedule(stTrigger)

        Dim dateCriterion As DateCriterion = NewDateCriterion(winTrigger.StartBoundary, winTrigger.EndBoundary)
        dateCriterion.CriterionType = DateCriterionType.SpecificDays

        ' When every week is selected, one specification lists the weekdays with no week
        ' occurrence.
        If winTrigger.WeeksOfMonth = WhichWeek.AllWeeks Then
            Dim daySpecFixed As DaySpecification = NewDaySpecification()
            daySpecFixed.SpecificationType = DaySpecificationType.SpecificWeekDayMonth

            Dim weekdays As Integer = winTrigger.DaysOfWeek
            For i As Integer = 1 To 7
                If Bitmask.HasBit(weekdays, i - 1) Then
                    daySpecFixed.SetWeekday(i, True)
                End If
            Next

            dateCriterion.Days.Add(daySpecFixed)
        Else
            ' Each selected week adds its own set of specifications. With the first and third
            ' weeks on Monday and Friday, four specifications are added: two weeks times two
            ' weekdays.
            If winTrigger.WeeksOfMonth.HasFlag(WhichWeek.FirstWeek) Then
                AddDaySpecification(dateCriterion, winTrigger.MonthsOfYear, winTrigger.DaysOfWeek, OccurrenceType.FirstWeek)
            End If

            If winTrigger.WeeksOfMonth.HasFlag(WhichWeek.SecondWeek) Then
                AddDaySpecification(dateCriterion, winTrigger.MonthsOfYear, winTrigger.DaysOfWeek, OccurrenceType.SecondWeek)
            End If

            If winTrigger.WeeksOfMonth.HasFlag(WhichWeek.ThirdWeek) Then
                AddDaySpecification(dateCriterion, winTrigger.MonthsOfYear, winTrigger.DaysOfWeek, OccurrenceType.ThirdWeek)
            End If

            If winTrigger.WeeksOfMonth.HasFlag(WhichWeek.FourthWeek) Then
                AddDaySpecification(dateCriterion, winTrigger.MonthsOfYear, winTrigger.DaysOfWeek, OccurrenceType.FourthWeek)
            End If

            If winTrigger.WeeksOfMonth.HasFlag(WhichWeek.LastWeek) Then
                AddDaySpecification(dateCriterion, winTrigger.MonthsOfYear, winTrigger.DaysOfWeek, OccurrenceType.LastWeekOfMonth)
            End If
        End If

        schedule.DateCriterion = dateCriterion

        schedule.TimeCriterion = NewTimeCriterion(winTrigger.StartBoundary, winTrigger.Repetition, winTrigger.RandomDelay)

        Return stTrigger
    End Function

    ''' <summary>
    ''' A one-time trigger is expressed as an interval of one day starting at the start boundary.
    ''' The boundaries and time criterion come from the task.
    ''' </summary>
    Private Function ConvertTimeTrigger(winTask As Microsoft.Win32.TaskScheduler.Task, winTrigger As Microsoft.Win32.TaskScheduler.TimeTrigger) As Client.ScheduleTrigger
        Dim stTrigger As ScheduleTrigger = NewScheduleTrigger()
        Dim schedule As Schedule = NewSchedule(stTrigger)

        Dim dateCriterion As DateCriterion = NewDateCriterion(winTrigger.StartBoundary, winTrigger.EndBoundary)
        dateCriterion.CriterionType = DateCriterionType.DayInterval
        dateCriterion.Interval = 1
        schedule.DateCriterion = dateCriterion

        schedule.TimeCriterion = NewTimeCriterion(winTrigger.StartBoundary, winTrigger.Repetition, winTrigger.RandomDelay)

        Return stTrigger
    End Function

    ''' <summary>
    ''' One specification lists the selected weekdays, with Recurrence taken from the week interval;
    ''' for example, an interval of 2 gives every other week.
    ''' </summary>
    Private Function ConvertWeeklyTrigger(winTask As Microsoft.Win32.TaskScheduler.Task, winTrigger As Microsoft.Win32.TaskScheduler.WeeklyTrigger) As Client.ScheduleTrigger
        Dim stTrigger As ScheduleTrigger = NewScheduleTrigger()
        Dim schedule As Schedule = NewSchedule(stTrigger)

        Dim dateCriterion As DateCriterion = NewDateCriterion(winTrigger.StartBoundary, winTrigger.EndBoundary)

        Dim daySpecWeekly As DaySpecification = NewDaySpecification()
        daySpecWeekly.SpecificationType = DaySpecificationType.SpecificWeekDayMonth
        daySpecWeekly.Recurrence = winTrigger.WeeksInterval
        Dim weekdays As Integer = winTrigger.DaysOfWeek
        For i As Integer = 1 To 7
            If Bitmask.HasBit(weekdays, i - 1) Then
                daySpecWeekly.SetWeekday(i, True)
            End If
        Next

        dateCriterion.Days.Add(daySpecWeekly)

        schedule.DateCriterion = dateCriterion

        schedule.TimeCriterion = NewTimeCriterion(winTrigger.StartBoundary, winTrigger.Repetition, winTrigger.RandomDelay)
        Return stTrigger
    End Function

#End Region

#Region "Actions"
    ''' <summary>
    ''' Program actions become execution steps and e-mail actions become notification steps; other
    ''' action types are logged and skipped.
    ''' </summary>
    Private Function ConvertAction(winTask As Microsoft.Win32.TaskScheduler.Task, action As Microsoft.Win32.TaskScheduler.Action) As Client.JobStep
        Select Case action.ActionType
            Case TaskActionType.Execute
                Return ConvertExecutionAction(winTask, action)
            Case TaskActionType.SendEmail
                Return ConvertEmailAction(winTask, action)
            Case Else
                LogError("Cannot convert action " + action.ToString)
                Return Nothing
        End Select
    End Function

    Private Function ConvertExecutionAction(winTask As Microsoft.Win32.TaskScheduler.Task, action As Microsoft.Win32.TaskScheduler.ExecAction) As Client.JobStep
        Dim jobStep As Client.JobStep = DataContext.CreateObject(ClassID.JobStep)
        Dim execTask As Client.ProgramExecutionTask = DataContext.CreateObject(ClassID.ProgramExecutionTask)
        execTask.ExecutionTarget = action.Path
        execTask.CommandLineParameters = action.Arguments
        ' The startup directory is set only when it differs from the program's own folder. For
        ' C:\Tools\run.exe, a working directory of C:\Tools is dropped and C:\Data is kept.
        If Not String.IsNullOrEmpty(action.WorkingDirectory) AndAlso Not String.IsNullOrEmpty(action.Path) AndAlso Not Path.GetDirectoryName(action.Path).Equals(action.WorkingDirectory, StringComparison.OrdinalIgnoreCase) Then
            execTask.StartupDirectory = action.WorkingDirectory
        End If
        jobStep.Task = execTask

        ' A time limit of zero adds no termination response.
        If winTask.Definition.Settings.ExecutionTimeLimit.TotalSeconds > 0 Then
            Me.ConfigureTimeLimit(winTask, jobStep)
        End If

        Return jobStep
    End Function

    ''' <summary>
    ''' Returns one recipient per e-mail address. Address lookup tries the import cache first, then
    ''' existing recipients with that address (the first match is used), and only then creates a new
    ''' recipient. Empty or unparsable entries give Nothing.
    ''' </summary>
    Private Function GetRecipient(ByVal source As String) As NotificationIndividual
        If String.IsNullOrEmpty(source) Then Return Nothing
        Dim info As EmailRecipient = EmailRecipient.FromString(source)
        If info Is Nothing Then Return Nothing

        Dim result As NotificationIndividual = Nothing

        If seenRecipients.TryGetValue(info.Address, result) Then
            Return result
        ElseIf DataContext.GetNotificationRecipientsForAddress(NotificationAddressType.Email, info.Address).Count > 0 Then
            result = DataContext.GetNotificationRecipientsForAddress(NotificationAddressType.Email, info.Address)(0)
            seenRecipients.Add(info.Address, result)

            Return result
        End If

        result = DataContext.CreateObject(ClassID.NotificationIndividual)

        ' When the entry has no display name, the address is used as the recipient's name.
        If String.IsNullOrEmpty(info.Name) Then
            result.Name = info.Address
        Else
            result.Name = info.Name
        End If

        Dim ea As NotificationAddress = DataContext.CreateObject(ClassID.NotificationAddress)
        ea.AddressType = NotificationAddressType.Email
        ea.RecipientAddress = info.Address
        result.Addresses.Add(ea)
        ' Caching the new recipient makes later tasks within this import that name the same
        ' address share this object rather than create another.
        seenRecipients.Add(info.Address, result)

        Return result
    End Function

    Private Function GetCredentials(ByVal source As String) As CredentialProfile
        'Task Scheduler always uses stored credentials, so anything with a password can be ignored
        If String.IsNullOrEmpty(source) Then Return Nothing

        Dim profile As CredentialProfile = Nothing

        ' Lookup order is the import cache, then an existing profile for the account, then a new
        ' profile.
        If seenCredentials.TryGetValue(source, profile) Then
            Return profile
        Else
            profile = DataContext.GetCredentialProfile(source, Nothing, Nothing)

            If profile IsNot Nothing Then
                seenCredentials.Add(source, profile)
                Return profile
            End If

            LogWarning("Password needs to be set for new Credential Profile " + source)
            ' The new profile holds only the user ID. It is cached so every task run by this
            ' account within the import shares it, and the warning is logged once.
            profile = DataContext.CreateObject(ClassID.CredentialProfile)
            profile.UserID = source
            seenCredentials.Add(source, profile)
        End If

        Return profile
    End Function

    Private Sub AddRecipients(ByVal task As NotificationTask, recipientList As String)
        If String.IsNullOrEmpty(recipientList) Then Return

        Dim recipients() As String = recipientList.Split({";"c, ","c})

        For Each rcpt As String In recipients
            Dim ni As NotificationIndividual = GetRecipient(rcpt)

            If ni IsNot Nothing Then
                task.Recipients.Add(ni)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The subject and body are copied. Recipients from To and Cc are merged into one recipient
    ''' list, and each attachment path becomes a file capture specification.
    ''' </summary>
    Private Function ConvertEmailAction(ByVal winTask As Microsoft.Win32.TaskScheduler.Task, action As EmailAction) As Client.JobStep
        Dim jobStep As Client.JobStep = DataContext.CreateObject(ClassID.JobStep)
        Dim notify As NotificationTask = DataContext.CreateObject([Shared].ClassID.NotificationTask)

        notify.NotificationSubject = action.Subject
        notify.NotificationMessage = action.Body
        AddRecipients(notify, action.To)
        AddRecipients(notify, action.Cc)

        If Not action.Attachments Is Nothing Then
            For Each attachment In action.Attachments
                AddAttachment(notify, CStr(attachment))
            Next
        End If

        jobStep.Task = notify

        Return jobStep
    End Function

    ''' <summary>
    ''' The file name is stored as the specification text as given.
    ''' </summary>
    Private Sub AddAttachment(task As NotificationTask, fileName As String)
        Dim spec As FileCaptureSpec = DataContext.CreateObject([Shared].ClassID.FileCaptureSpec)
        spec.FileSpecification = fileName
        task.Attachments.Add(spec)
    End Sub
#End Region
#End Region


#Region "Save Imported Objects"

    ''' <summary>
    ''' Saves the jobs that are still selected in the grid, one at a time, logging each result.
    ''' </summary>
    Private Sub btnSaveJobs_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveJobs.Click
        DataContext.CreateUnitOfWork()
        Utility.ShowHourglass(True)

        For Each jobItem As JobListItem In createdJobs
            Dim msgs As New [Shared].MessageCollection()
            Dim saveSuccess As Boolean = False

            Try
                ' Unselected jobs are left alone. Successful saves clear Selected, so clicking
                ' Save again retries only the jobs that failed.
                If jobItem.Selected Then
                    Dim job As Job = jobItem.Job
                    LogMessage("Saving " + job.FullyQualifiedName)
                    job.Save(msgs)

                    ' Any message above Information severity counts as a failed save, and the
                    ' messages are both logged and shown.
                    If msgs.HighestSeverity > [Shared].MessageSeverity.Information Then
                        LogError(String.Format("Save failed:{0}{1}", Environment.NewLine, msgs.ToString([Shared].Message.FormatOptions.Multiline Or [Shared].Message.FormatOptions.Simple)))
                        ErrorHandling.ShowMessages(msgs, Me)
                        saveSuccess = False
                    Else
                        saveSuccess = True
                        jobItem.Selected = False
                    End If

                    ' After each failed save the user chooses whether to go on; answering No stops
                    ' at that job.
                    If Not saveSuccess AndAlso (MessageBox.Show("Continue saving jobs?", "Continue", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Yes) Then
                        Exit For
                    End If
                End If
            Catch msgEx As [Shared].MessageException
                ErrorHandling.ShowMessage(msgEx.ContainedMessage, Me)
            Catch ex As Exception
                LogError(ex.Message)
            End Try

        Next

        Utility.ShowHourglass(False)
        LogMessage("Save complete")
    End Sub

#End Region

#Region "Output grid"

    ''' <summary>
    ''' Writes the whole log text to a file the user picks, replacing that file's contents.
    ''' </summary>
    Private Sub btnSaveMessages_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveMessages.Click
        Try
            Dim dlg As New SaveFileDialog()
            dlg.CheckPathExists = True
            dlg.OverwritePrompt = True
            dlg.DefaultExt = ".txt"
            dlg.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"

            If dlg.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub
            Utility.ShowHourglass(True)

            Using w As System.IO.StreamWriter = System.IO.File.CreateText(dlg.FileName)
                w.Write(Me.outputBox.Text)
            End Using

            Utility.ShowHourglass(False)
        Catch ex As Exception
            ShowError(ex.Message)
            Utility.ShowHourglass(False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the edit-button column reacts. Editing needs the client context, which is Nothing when
    ''' the window runs outside the console.
    ''' </summary>
    Private Sub importedJobsList_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles importedJobsList.CellContentClick
        If importedJobsList.Columns(e.ColumnIndex).Name = "btnEditObject" Then
            If ClientContext Is Nothing Then
                MessageBox.Show("This function is only available when the tool is run as a Console plugin.", "Not Available", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Rows are bound to JobListItem objects, so the row's bound item leads straight to its
            ' job.
            Dim job As Job = DirectCast(importedJobsList.Rows(e.RowIndex).DataBoundItem, JobListItem).Job
            ObjectEditor.EditObject(ClientContext, Me, job, True, False, False, Nothing)
        End If
    End Sub

    Private Sub btnSelectAllTasks_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles btnSelectAllTasks.LinkClicked
        SelectAllTasks(True)
    End Sub

    Private Sub btnSelectNoTasks_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles btnSelectNoTasks.LinkClicked
        SelectAllTasks(False)
    End Sub

    ''' <summary>
    ''' Checks or unchecks every entry in the task list.
    ''' </summary>
    Private Sub SelectAllTasks(bCheck As Boolean)
        For i As Integer = 0 To taskList.Items.Count - 1
            taskList.SetItemChecked(i, bCheck)
        Next
    End Sub

#End Region

End Class
