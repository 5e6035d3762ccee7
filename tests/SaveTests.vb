Imports RenroTia.adTempus.Client
Imports RenroTia.adTempus.Shared

Public Class SaveTests
    ''' <summary>
    ''' Gives the names of the jobs fetched from one group, in the order returned, for comparing
    ''' with an array.
    ''' </summary>
    Private Function SavedNames(ByVal group As JobGroup) As String()
        Return group.GetJobs(ObjectFetchOptions.Simple, False).Select(Function(j) j.Name).ToArray()
    End Function

    <Fact>
    Public Sub SaveJobsStoresTheCheckedJobsAndUnchecksThem()
        Dim scheduler As New Scheduler()
        Using window As JobImportWindow = Ui.Open(scheduler)
            Ui.Read(window)
            Dim jobs As List(Of JobListItem) = Ui.Import(window)
            ' Row 1 is Cleanup, the second imported job, and column 0 holds its save checkbox, so
            ' Cleanup is left out of the save.
            window.importedJobsList.Rows(1).Cells(0).Value = False
            window.btnSaveJobs.PerformClick()

            Dim root As JobGroup = Ui.RootGroup(scheduler)
            Dim reports As JobGroup = root.GetGroups(ObjectFetchOptions.Simple, False).Single()
            ' Each saved job lands in the group that matches its task folder: the root, Reports,
            ' and Reports\Monthly.
            Assert.Equal({"Backup"}, SavedNames(root))
            Assert.Equal({"Weekly Report"}, SavedNames(reports))
            Assert.Equal({"Month End"}, SavedNames(reports.GetGroups(ObjectFetchOptions.Simple, False).Single()))
            ' After saving, every item is unchecked, both the saved jobs and Cleanup, which was
            ' unchecked before.
            Assert.Equal({False, False, False, False}, jobs.Select(Function(j) j.Selected))
            Assert.Contains("Save complete", window.outputBox.Text)

            ' Read and import again: only the job left unsaved is converted.
            Ui.Read(window)
            ' Only Cleanup is listed. One warning for each job already stored shows that the other
            ' three were recognised and skipped.
            Assert.Equal({"Cleanup"}, Ui.Import(window).Select(Function(j) j.Job.Name))
            Assert.Equal(3, window.outputBox.Lines.Count(Function(l) l = "WARN:  Job already exists in adTempus. Not converting again."))
        End Using
    End Sub

    <Fact>
    Public Sub FailedSaveIsShownAndNoStopsTheLoop()
        Dim scheduler As New Scheduler()
        Using window As JobImportWindow = Ui.Open(scheduler)
            Ui.Read(window)
            Dim jobs As List(Of JobListItem) = Ui.Import(window, "\Backup", "\Cleanup")
            ' A blank name makes the save of the first job fail.
            jobs(0).Job.Name = ""

            ' Answering No to the continue prompt stops the loop before Cleanup is tried, so
            ' nothing is stored and both jobs stay checked.
            Dim shown As List(Of String) = Ui.AnswerDialogs(Sub() window.btnSaveJobs.PerformClick(), DialogResult.No)

            ' The failure shows two modal dialogs in turn: the error itself, then the question
            ' whether to go on.
            Assert.Equal({"Messages: A job must have a name.", "Continue: Continue saving jobs?"}, shown)
            Assert.Contains("ERROR: Save failed:" + Environment.NewLine + "A job must have a name.", window.outputBox.Text)
            Assert.True(jobs(0).Selected)
            Assert.True(jobs(1).Selected)
            Assert.Empty(SavedNames(Ui.RootGroup(scheduler)))
        End Using
    End Sub

    <Fact>
    Public Sub EditOpensTheObjectEditorOnTheRowsJob()
        Using window As JobImportWindow = Ui.Open(New Scheduler())
            Ui.Read(window)
            Dim jobs As List(Of JobListItem) = Ui.Import(window)
            Dim edited As Object = Nothing
            ' Cell (2, 1) is column 2 of the second row. OnCellContentClick is protected, so it is
            ' raised by reflection, as a click on that cell would.
            Ui.AnswerDialogs(Sub() Ui.Raise(window.importedJobsList, "OnCellContentClick", New DataGridViewCellEventArgs(2, 1)), DialogResult.OK,
                             Sub(dialog) edited = dialog.Controls.OfType(Of PropertyGrid)().Single().SelectedObject)
            Assert.Same(jobs(1).Job, edited)
        End Using

        ' Without a client context, editing is refused with a message box instead of opening an
        ' editor.
        Using window As JobImportWindow = Ui.Open(New Scheduler(), withContext:=False)
            Ui.Read(window)
            Ui.Import(window)
            Dim shown As List(Of String) = Ui.AnswerDialogs(Sub() Ui.Raise(window.importedJobsList, "OnCellContentClick", New DataGridViewCellEventArgs(2, 1)), DialogResult.OK)
            Assert.Equal({"Not Available: This function is only available when the tool is run as a Console plugin."}, shown)
        End Using
    End Sub

    <Fact>
    Public Sub AnAccountGetsItsStoredProfileOrOneNewProfile()
        Dim scheduler As New Scheduler()
        Using window As JobImportWindow = Ui.Open(scheduler)
            Ui.Read(window)
            ' Backup's credential profile is stored together with the job, so the next import can
            ' find it.
            Dim stored As CredentialProfile = Ui.Job(Ui.Import(window, "\Backup"), "Backup").Credentials
            window.btnSaveJobs.PerformClick()

            Ui.Read(window, "fileserver")
            ' Archive on fileserver runs under the same account, so it gets the stored profile
            ' instance itself, and no password warning is logged.
            Assert.Same(stored, Ui.Job(Ui.Import(window), "Archive").Credentials)
            Assert.DoesNotContain("Password needs to be set", window.outputBox.Text)

            Ui.Read(window)
            ' Both Reports tasks use an account that has no stored profile. They share one new
            ' profile, and the password warning is logged only once.
            Dim jobs As List(Of JobListItem) = Ui.Import(window, "Reports\Weekly Report", "Reports\Monthly\Month End")
            Assert.Equal("CONTOSO\reports", Ui.Job(jobs, "Weekly Report").Credentials.UserID)
            Assert.Same(Ui.Job(jobs, "Weekly Report").Credentials, Ui.Job(jobs, "Month End").Credentials)
            Assert.Single(window.outputBox.Lines, "WARN:  Password needs to be set for new Credential Profile CONTOSO\reports")
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressAlreadyStoredGetsItsStoredRecipient()
        Dim scheduler As New Scheduler()
        Using window As JobImportWindow = Ui.Open(scheduler)
            Ui.Read(window)
            Dim weekly As NotificationTask = Ui.Job(Ui.Import(window, "Reports\Weekly Report"), "Weekly Report").Steps.Single().Task
            window.btnSaveJobs.PerformClick()

            Ui.Read(window, "fileserver")
            Dim archive As NotificationTask = Ui.Job(Ui.Import(window), "Archive").Steps.Single().Task
            ' Saving Weekly Report stored its first recipient. Archive's single recipient has that
            ' stored address, so the import reuses the same recipient object.
            Assert.Same(weekly.Recipients(0), archive.Recipients.Single())
        End Using
    End Sub
End Class
