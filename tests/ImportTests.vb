Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.Shared

Public Class ImportTests
    ''' <summary>
    ''' Top-level tasks carry a leading backslash and tasks in folders do not; imported jobs drop
    ''' that backslash, as the FullyQualifiedName check in ImportMakesGroupsAndJobSettings shows.
    ''' </summary>
    Private ReadOnly LocalTasks As String() = {"\Backup", "\Cleanup", "Reports\Monthly\Month End", "Reports\Weekly Report"}

    ''' <summary>
    ''' Turns the task list's items into their display strings, so a whole listing can be compared
    ''' with one Assert.Equal against an array.
    ''' </summary>
    Private Function Listed(ByVal window As JobImportWindow) As String()
        Return window.taskList.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub ReadListsTheComputersTasksChecked()
        ' Ui.Open shows the window and pumps messages before returning. The Using block disposes
        ' the window even when an assertion fails.
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            Assert.Equal(LocalTasks, Listed(window))
            ' A read checks every listed task and moves to the import tab, so Import can run
            ' straight after Read without touching the checks.
            Assert.Equal(LocalTasks.Length, window.taskList.CheckedItems.Count)
            Assert.Same(window.tabImport, window.TabControl1.SelectedTab)

            ' Reading a remote computer replaces the list rather than adding to it: only that
            ' computer's single task remains.
            Ui.Read(window, "fileserver", "CONTOSO\admin")
            Assert.Equal({"\Archive"}, Listed(window))

            ' The unreachable host reports through a modal message box, which would block the
            ' test. AnswerDialogs records it as caption and text and answers OK, and the list is
            ' left empty.
            Dim shown As List(Of String) = Ui.AnswerDialogs(Sub() Ui.Read(window, "nosuchhost"), DialogResult.OK)
            Assert.Equal({"Error: The computer nosuchhost cannot be reached."}, shown)
            Assert.Empty(Listed(window))
        End Using
    End Sub

    <Fact>
    Public Sub SelectNoneAndSelectAllClearAndCheckEveryTask()
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            ' These are link labels, so Ui.Click raises their protected link-clicked event through
            ' reflection instead of using PerformClick.
            Ui.Click(window.btnSelectNoTasks)
            Assert.Equal(0, window.taskList.CheckedItems.Count)

            Ui.Click(window.btnSelectAllTasks)
            Assert.Equal(LocalTasks.Length, window.taskList.CheckedItems.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ImportWithNothingCheckedOrAFailureImportsNoJobs()
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            Ui.Click(window.btnSelectNoTasks)
            ' Ui.Import returns the grid's data source, which stays Nothing when no task is
            ' checked. Save stays disabled because nothing was converted.
            Assert.Null(Ui.Import(window))
            Assert.Contains("No jobs imported", window.outputBox.Text)
            Assert.False(window.btnSaveJobs.Enabled)

            ' The computer can no longer be reached when Import connects again.
            Ui.Read(window, "fileserver")
            ' Read has already succeeded against the sample store. Pointing the root at a folder
            ' name that does not exist makes only the connection that Import makes fail.
            Dim root As String = Environment.GetEnvironmentVariable("TASKSCHEDULER_ROOT")
            Environment.SetEnvironmentVariable("TASKSCHEDULER_ROOT", root + "-gone")
            Dim shown As List(Of String) = Ui.AnswerDialogs(Sub()
                                                                ' Import is clicked directly and the loop pumped for
                                                                ' a fixed second, rather than through Ui.Import,
                                                                ' whose wait looks for completion text in the
                                                                ' output. The pumping also lets the dialog timer
                                                                ' answer the error box.
                                                                window.btnImport.PerformClick()
                                                                Ui.Pump(1000)
                                                            End Sub, DialogResult.OK)
            ' The root is restored before any assertion can throw, so later tests still find the
            ' sample tasks. The assembly runs its tests one at a time, so no other test sees the
            ' changed value meanwhile.
            Environment.SetEnvironmentVariable("TASKSCHEDULER_ROOT", root)
            Assert.Equal({"Error: Import failed: The computer fileserver cannot be reached."}, shown)
            Assert.False(window.btnSaveJobs.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ImportMakesGroupsAndJobSettings()
        ' The scheduler is kept so that the groups the import creates can be fetched from its root
        ' group.
        Dim scheduler As New Scheduler()
        Using window As JobImportWindow = Ui.Open(scheduler)
            Ui.Read(window)
            Dim jobs As List(Of JobListItem) = Ui.Import(window)

            ' A successful import moves to the save tab and enables Save, with every converted job
            ' checked for saving.
            Assert.Same(window.tabSave, window.TabControl1.SelectedTab)
            Assert.True(window.btnSaveJobs.Enabled)
            Assert.Equal({"Backup", "Cleanup", "Reports\Monthly\Month End", "Reports\Weekly Report"}, jobs.Select(Function(j) j.FullyQualifiedName))
            Assert.True(jobs.All(Function(j) j.Selected))

            ' Reports is made once, for both of its tasks, and saved with Monthly below it.
            Dim reports As JobGroup = Ui.RootGroup(scheduler).GetGroups(ObjectFetchOptions.Simple, False).Single()
            Assert.Equal("Reports", reports.Name)
            Assert.Equal("Monthly", reports.GetGroups(ObjectFetchOptions.Simple, False).Single().Name)

            Dim backup As Job = Ui.Job(jobs, "Backup")
            Assert.Equal("Nightly backup of the file shares", backup.Description)
            Assert.Equal(HoldType.None, backup.HoldType)
            Assert.True(backup.RunElevated)
            Assert.Equal(AlreadyRunningBehavior.AllowSimultaneousExecution, backup.AlreadyRunningBehavior)
            Assert.Equal(RestartOptions.RunIfMissed, backup.RestartOptions)
            ' Backup's restart-on-failure setting becomes one response: a job exception triggers a
            ' restart of the step, with the task's delay and retry count carried over.
            Dim restart As Response = backup.Responses.Single()
            Assert.Equal(JobEvent.JobException, restart.Events.Single().Event)
            Assert.Equal(JobControlActionType.RestartStep, restart.Actions.Single().ControlType)
            Assert.Equal(300, restart.Actions.Single().RestartDelay)
            Assert.Equal(3, restart.Actions.Single().RetryLimit)

            Dim cleanup As Job = Ui.Job(jobs, "Cleanup")
            ' Cleanup's account cannot be identified, so the job gets no credential profile and
            ' the import logs a warning instead of failing.
            Assert.Null(cleanup.Credentials)
            Assert.Contains("WARN:  Cannot identify user", window.outputBox.Text)
            Assert.False(cleanup.RunElevated)
            Assert.Equal(AlreadyRunningBehavior.Skip, cleanup.AlreadyRunningBehavior)
            Assert.Equal(RestartOptions.None, cleanup.RestartOptions)
            Assert.Empty(cleanup.Responses)

            Assert.Equal(HoldType.HoldForEver, Ui.Job(jobs, "Month End").HoldType)
            Dim weekly As Job = Ui.Job(jobs, "Weekly Report")
            Assert.Equal(HoldType.HoldPending, weekly.HoldType)
            ' Weekly Report waits for the running instance instead of skipping, and its wait limit
            ' is carried into WaitStartLimit.
            Assert.Equal(AlreadyRunningBehavior.WaitForStart, weekly.AlreadyRunningBehavior)
            Assert.Equal(1440, weekly.WaitStartLimit)

            ' Importing again without reading again lists each job once.
            Assert.Equal(4, Ui.Import(window).Count)
        End Using
    End Sub

    ''' <summary>
    ''' Expects a ScheduleTrigger with exactly one schedule. DirectCast throws for any other trigger
    ''' type, and Single throws for zero or several schedules, so each call also checks that shape.
    ''' </summary>
    Private Function OnlySchedule(ByVal trigger As Client.Trigger) As Schedule
        Return DirectCast(trigger, ScheduleTrigger).Schedules.Single()
    End Function

    <Fact>
    Public Sub ImportConvertsEachTriggerKind()
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            Dim jobs As List(Of JobListItem) = Ui.Import(window)

            ' Daily, every second day, every 15 minutes for 4 hours, with an end date.
            Dim backup As Job = Ui.Job(jobs, "Backup")
            ' Worked example: a 4-hour repetition starting at 22:00 on 6 January ends at 02:00 on
            ' the 7th, crossing midnight into the next day.
            Dim daily As Schedule = OnlySchedule(backup.Triggers(0))
            Assert.True(backup.Triggers(0).Enabled)
            Assert.Equal(DateCriterionType.DayInterval, daily.DateCriterion.CriterionType)
            Assert.Equal(2, daily.DateCriterion.Interval)
            Assert.Equal(#2025-12-31 23:59#, daily.DateCriterion.EndDate.Value)
            Assert.Equal(TimeCriterionType.TimeInterval, daily.TimeCriterion.CriterionType)
            Assert.Equal(#2024-01-06 22:00#, daily.TimeCriterion.StartTime)
            Assert.Equal(#2024-01-07 02:00#, daily.TimeCriterion.EndTime)
            Assert.Equal(15, daily.TimeCriterion.Interval)
            Assert.Equal(600, daily.TimeCriterion.StartWithin)

            ' One-time, disabled, repeating hourly for two days: the window stops a minute short of a day.
            Dim once As Schedule = OnlySchedule(backup.Triggers(1))
            ' The task's disabled trigger stays disabled after conversion, and a one-time trigger
            ' gets no end date.
            Assert.False(backup.Triggers(1).Enabled)
            Assert.Null(once.DateCriterion.EndDate)
            Assert.Equal(#2024-03-02 06:29#, once.TimeCriterion.EndTime)
            ' The warning appears exactly once: the weekly trigger below repeats for exactly 24
            ' hours and must not log it.
            Assert.Single(window.outputBox.Lines, Function(l) l.Contains("repeat duration of more than 24 hours"))

            ' Weekly, every second week, on Monday and Friday, repeating for exactly 24 hours.
            Dim weekly As Schedule = OnlySchedule(Ui.Job(jobs, "Weekly Report").Triggers.Single())
            Dim weekdays As DaySpecification = weekly.DateCriterion.Days.Single()
            Assert.Equal(2, weekdays.Recurrence)
            ' Day flags are indexed from 1, with 1 as Sunday, so Monday and Friday are 2 and 6;
            ' index 0 is never looked at.
            Assert.Equal({2, 6}, Enumerable.Range(1, 7).Where(Function(d) weekdays.Weekdays(d)))
            Assert.Equal(#2024-01-02 07:59#, weekly.TimeCriterion.EndTime)

            ' Monthly on days 1, 15 and the last, in January and July.
            Dim monthEnd As Job = Ui.Job(jobs, "Month End")
            Dim monthly As DaySpecification = OnlySchedule(monthEnd.Triggers(0)).DateCriterion.Days.Single()
            ' Month flags are indexed 1 to 12, so January and July are 1 and 7. The last day of
            ' the month is a separate flag, not day 31.
            Assert.Equal({1, 7}, Enumerable.Range(1, 12).Where(Function(m) monthly.Months(m)))
            Assert.Equal({1, 15}, Enumerable.Range(1, 31).Where(Function(d) monthly.Days(d)))
            Assert.True(monthly.LastDayOfMonth)
            Assert.Equal(TimeCriterionType.Times, OnlySchedule(monthEnd.Triggers(0)).TimeCriterion.CriterionType)

            ' Monday and Wednesday of the first and the last week: one specification each.
            Dim byWeek As List(Of DaySpecification) = OnlySchedule(monthEnd.Triggers(1)).DateCriterion.Days
            ' Two weeks times two weekdays gives four specifications, ordered by occurrence first
            ' and then by weekday.
            Assert.Equal(New OccurrenceType() {OccurrenceType.FirstWeek, OccurrenceType.FirstWeek, OccurrenceType.LastWeekOfMonth, OccurrenceType.LastWeekOfMonth}, byWeek.Select(Function(d) d.Occurrence).ToArray())
            ' IndexOf finds the first set weekday, which is the only one set in each
            ' specification: 2 is Monday and 4 is Wednesday.
            Assert.Equal({2, 4, 2, 4}, byWeek.Select(Function(d) Array.IndexOf(Of Boolean)(d.Weekdays, True)))
            ' Skipping index 0, every month flag from 1 to 12 must be set.
            Assert.True(byWeek.All(Function(d) d.Months.Skip(1).All(Function(m) m)))

            ' Every Sunday of every week, every 30 minutes without end: one specification, no
            ' occurrence, and the window stops a minute short of a day.
            Dim everyWeek As DaySpecification = OnlySchedule(monthEnd.Triggers(2)).DateCriterion.Days.Single()
            Assert.Equal(DaySpecificationType.SpecificWeekDayMonth, everyWeek.SpecificationType)
            Assert.Equal({1}, Enumerable.Range(1, 7).Where(Function(d) everyWeek.Weekdays(d)))
            Assert.Equal(#2024-01-02 02:59#, OnlySchedule(monthEnd.Triggers(2)).TimeCriterion.EndTime)

            ' The logon trigger is logged and left out.
            Assert.Contains("ERROR: Cannot convert trigger Logon trigger", window.outputBox.Text)
            ' Single also proves that the logon trigger was dropped rather than converted into an
            ' empty schedule.
            Dim cleanupTime As TimeCriterion = OnlySchedule(Ui.Job(jobs, "Cleanup").Triggers.Single()).TimeCriterion
            Assert.Equal({#2024-05-01 12:00#}, cleanupTime.Times)
        End Using
    End Sub

    <Fact>
    Public Sub ImportConvertsProgramAndEmailSteps()
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            Dim jobs As List(Of JobListItem) = Ui.Import(window)

            Dim backupStep As JobStep = Ui.Job(jobs, "Backup").Steps.Single()
            Dim program As ProgramExecutionTask = backupStep.Task
            Assert.Equal("C:\Tools\backup.exe", program.ExecutionTarget)
            Assert.Equal("/all", program.CommandLineParameters)
            Assert.Equal("D:\Backup", program.StartupDirectory)
            ' The step's time limit becomes a response: once the step has been running for 7200
            ' seconds, which is two hours, it is terminated.
            Dim timeLimit As Response = backupStep.Responses.Single()
            Assert.Equal(JobEvent.StepIsRunning, timeLimit.Events.Single().Event)
            Assert.Equal(7200, timeLimit.Events.Single().Threshold)
            Assert.Equal(JobControlActionType.TerminateStep, timeLimit.Actions.Single().ControlType)

            ' The working directory is the program's folder, and the time limit is none.
            Dim monthEndStep As JobStep = Ui.Job(jobs, "Month End").Steps.Single()
            Assert.Null(DirectCast(monthEndStep.Task, ProgramExecutionTask).StartupDirectory)
            Assert.Empty(monthEndStep.Responses)

            ' Only the program step is kept; the time limit is the format's default of 72 hours.
            Dim cleanupStep As JobStep = Ui.Job(jobs, "Cleanup").Steps.Single()
            Assert.Equal("C:\Tools\cleanup.cmd", DirectCast(cleanupStep.Task, ProgramExecutionTask).ExecutionTarget)
            ' 259200 is 72 × 3600, the 72-hour default expressed in seconds, the same unit as
            ' Backup's threshold.
            Assert.Equal(259200, cleanupStep.Responses.Single().Events.Single().Threshold)
            ' The message box and COM handler actions are logged as errors and skipped, which is
            ' why Steps.Single succeeds.
            Assert.Contains("ERROR: Cannot convert action ShowMessage action", window.outputBox.Text)
            Assert.Contains("ERROR: Cannot convert action ComHandler action", window.outputBox.Text)

            Dim mail As NotificationTask = Ui.Job(jobs, "Weekly Report").Steps.Single().Task
            Assert.Equal("Weekly report", mail.NotificationSubject)
            Assert.Equal("The weekly report is attached.", mail.NotificationMessage)
            ' The first recipient is a named one that holds its own address, while the other two
            ' are named by their addresses.
            Assert.Equal({"Operations", "boss@example.com", "audit@example.com"}, mail.Recipients.Select(Function(r) r.Name))
            Assert.Equal("ops@example.com", mail.Recipients(0).Addresses.Single().RecipientAddress)
            Assert.Equal({"C:\Reports\weekly.pdf"}, mail.Attachments.Select(Function(a) a.FileSpecification))
        End Using
    End Sub

    <Fact>
    Public Sub SaveLogWritesTheOutputToTheChosenFile()
        ' A fresh GUID name keeps the file from colliding with any existing file in the temp
        ' folder.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() + ".txt")
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            ' Importing Cleanup alone is enough to put messages into the output box for the save.
            Ui.Import(window, "\Cleanup")
            ' Answering None leaves the save dialog open for inspect. It types the path into the
            ' editable file-name combo box and clicks Save itself, matching the button text with
            ' the mnemonic & stripped.
            Ui.AnswerDialogs(Sub() window.btnSaveMessages.PerformClick(), DialogResult.None,
                             Sub(dialog)
                                 Dim controls As List(Of Control) = AllControls(dialog).ToList()
                                 controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                 controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Save").PerformClick()
                             End Sub)
            ' The file must hold exactly the output box's text.
            Assert.Equal(window.outputBox.Text, IO.File.ReadAllText(file))
        End Using
        IO.File.Delete(file)
    End Sub

    ''' <summary>
    ''' Walks a control tree depth-first, yielding each parent before its children, so controls
    ''' nested at any depth are found.
    ''' </summary>
    Private Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each descendant As Control In AllControls(child)
                Yield descendant
            Next
        Next
    End Function

    <Fact>
    Public Sub ClosingReleasesTheImport()
        ' There is no Using here, because the test inspects the window after Close and then
        ' disposes it itself.
        Dim window As JobImportWindow = Ui.Open(New Scheduler())
        Ui.Read(window)
        Ui.Import(window)
        window.Close()
        ' Closing clears the output, unbinds the imported job list and empties the task list, so
        ' the closed window keeps nothing of the import.
        Assert.Equal("", window.outputBox.Text)
        Assert.Null(window.importedJobsList.DataSource)
        Assert.Equal(0, window.taskList.Items.Count)
        window.Dispose()
    End Sub
End Class
