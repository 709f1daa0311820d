Imports SQLServerJobs

''' <summary>
''' Drives the program's Main form end to end against the server that Harness hosts, with one
''' Harness per test, so each test gets its own freshly loaded msdb and port. Small helpers read the
''' action log and grid on the UI thread, and Started waits for the first job-list load so that
''' later row selections find a filled grid. Tests click buttons, wait for log lines or recorded
''' prompts, and then check the form and the Msdb tables that the program changed. Prompts are
''' answered Yes by default, so start and stop clicks go through without the test confirming them.
''' </summary>
Public Class MainTests

    ''' <summary>
    ''' Invoke runs the read on the form's UI thread; the text is only a snapshot, so callers poll
    ''' it inside WaitFor rather than reading it once.
    ''' </summary>
    Friend Shared Function Log(main As Main) As String
        Return Harness.OnUi(main, Function() main.txtActionLog.Text)
    End Function

    ''' <summary>
    ''' Returns one column's values in display order, one string per row; Convert.ToString gives an
    ''' empty string for a Nothing cell instead of throwing. Column 1 holds the job names that
    ''' ClickForJob matches.
    ''' </summary>
    Friend Shared Function Grid(main As Main, column As Integer) As String()
        Return Harness.OnUi(main, Function() main.dgvAvailableJobs.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(column).Value)).ToArray())
    End Function

    ''' <summary>
    ''' A Main that cannot connect never logs this line, so a failed start-up ends in a
    ''' TimeoutException after the default 60 seconds.
    ''' </summary>
    Friend Shared Function Started(h As Harness) As Main
        Dim main = h.Show(Function() New Main)
        Harness.WaitFor(Function() Log(main).Contains("Status of jobs updated."), "the job list")
        Return main
    End Function

    ''' <summary>Selects the job's row as a click on it does, then clicks the button.</summary>
    Friend Shared Sub ClickForJob(main As Main, job As String, button As Button)
        ' First throws if no row's name cell equals the job, so a job missing from the grid fails
        ' here and not at the click.
        Harness.OnUi(main, Sub() main.dgvAvailableJobs.CurrentCell = main.dgvAvailableJobs.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells(1).Value.ToString() = job).Cells(1))
        ' Click waits until the button can be selected, which is false while a prompt holds the
        ' form, and does not wait for the click's handler to finish.
        Harness.Click(button)
    End Sub

    <Fact>
    Public Sub WithNoServerNameItAsksForOneAndDoesNotConnect()
        Using h As New Harness()
            ' Both the setting and its default are blanked, so the form has no server name to fall
            ' back on.
            SQLServerJobs.My.MySettings.Default.JobServer = ""
            SQLServerJobs.My.MySettings.Default("JobServerDefault") = ""
            Try
                Dim main = h.Show(Function() New Main)
                Harness.WaitFor(Function() h.Prompted("Server name has not been specified in the application settings."), "the prompt")
                Harness.WaitFor(Function() Harness.OnUi(main, Function() main.txtServerName.Visible AndAlso main.lblServerName.Visible AndAlso main.btnServerSave.Visible), "the server name box")
                ' There is no event to poll for here, so a one-second pause gives the form time to
                ' start a connection before the log is checked.
                Threading.Thread.Sleep(1000)
                ' Removing "Connecting..." first means only other text, such as "Connected to",
                ' can fail the check.
                Assert.DoesNotContain("Connect", Log(main).Replace("Connecting...", ""))
            Finally
                ' MySettings.Default is shared by every test in the process, so the default is
                ' restored even when an assertion fails.
                SQLServerJobs.My.MySettings.Default("JobServerDefault") = "localhost"
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SysadminConnectsAndCreatesMissingSupportObjects()
        ' The configure hook runs before the listener starts, so the very first connection finds
        ' msdb without the support objects.
        Using h As New Harness("dba", AddressOf Harness.WithoutSupportObjects)
            Dim main = h.Show(Function() New Main)
            Harness.WaitFor(Function() Log(main).Contains("Status of jobs updated."), "the start-up to end")
            Assert.Contains("Required objects have been created in MSDB.", Log(main))
            Assert.True(h.Prompted("Support objects were not detected in MSDB."))
            Assert.True(h.Prompted("agent_job_control_ZENNOLIN database role"))
            Assert.Contains("Running in Administrator View", Log(main))
            ' The port comes from listening on port 0, so the expected label is built from h.Port
            ' and not from a fixed number.
            Assert.Equal("Connected to localhost," & h.Port, Harness.OnUi(main, Function() main.lblStatus.Text))
            Assert.True(Harness.OnUi(main, Function() main.btnRebuildObjects.Visible AndAlso main.btnManageUsers.Visible AndAlso main.btnManageJobs.Visible))
            Assert.Equal(6, h.Msdb.Procedures.Count)
            Assert.Contains(New KeyValuePair(Of String, String)("cp_e_ZENNOLIN_start_job", "agent_job_control_ZENNOLIN"), h.Msdb.Grants)
        End Using
    End Sub

    <Fact>
    Public Sub RebuildRecreatesTheObjectsWithAnEmptyFilter()
        Using h As New Harness()
            Dim main = Started(h)
            Harness.Click(main.btnRebuildObjects)
            Harness.WaitFor(Function() Log(main).Contains("Required objects have been created in MSDB."), "the rebuild")
            ' After the rebuild the filter table is empty, which is why the refresh that follows
            ' finds no jobs.
            Assert.Empty(h.Msdb.Tables("sysjobs_ZENNOLIN_filter").Rows)
            Harness.Click(main.btnRefresh)
            Harness.WaitFor(Function() Log(main).Contains("WARNING - NO JOBS FOUND"), "the empty list")
        End Using
    End Sub

    <Fact>
    Public Sub UnknownLoginOrUnreachableServerCannotConnect()
        Using h As New Harness("nobody")
            Dim main = h.Show(Function() New Main)
            Harness.WaitFor(Function() Log(main).Contains("Failed connecting to localhost," & h.Port), "the failure")
            ' The server names the rejected login with its STANDIN prefix, and that text reaches
            ' the prompt unchanged.
            Assert.True(h.Prompted("Cannot connect to localhost," & h.Port & " - Login failed for user 'STANDIN\nobody'."))

            ' Existing connections stay open, but this second Main cannot reach the server; the
            ' longer 90-second wait allows for the connection attempt to time out.
            h.StopListening()
            main = h.Show(Function() New Main)
            Harness.WaitFor(Function() Log(main).Contains("Failed connecting to localhost," & h.Port), "the failure to reach the server", 90)
            Assert.True(h.Prompted("An error occurred connecting to the SQL Server: localhost," & h.Port))
        End Using
    End Sub

    <Fact>
    Public Sub PlainUserIsWarnedWhenSupportObjectsAreMissing()
        Using h As New Harness("operator", AddressOf Harness.WithoutSupportObjects)
            Dim main = h.Show(Function() New Main)
            Harness.WaitFor(Function() Log(main).Contains("WARNING - SUPPORT OBJECTS NOT FOUND IN MSDB"), "the warning")
            ' A plain login gets no admin buttons and, unlike the sysadmin case, no prompt about
            ' creating the objects.
            Assert.False(Harness.OnUi(main, Function() main.btnRebuildObjects.Visible OrElse main.btnManageUsers.Visible))
            Assert.Empty(h.Prompts)
        End Using
    End Sub

    <Fact>
    Public Sub GridListsManagedJobsAndRefusesThenDropsAJobTakenOffTheList()
        Using h As New Harness("operator")
            Dim main = Started(h)
            ' Rows come in name order, so in the later tests row 0 is Archive Logs, row 1 is
            ' Nightly Load and row 3 is Refresh Reports.
            Assert.Equal({"Archive Logs", "Nightly Load", "Purge Temp", "Refresh Reports"}, Grid(main, 1))
            Assert.Equal({"True", "True", "False", "True"}, Grid(main, 2))
            Assert.Equal("Compresses old logs", Grid(main, 3)(0))
            Assert.Equal("Idle", Grid(main, 7)(0))
            SyncLock h.Msdb
                ' The filter row is removed while the grid still lists the job, so the start below
                ' is for a job that the server no longer accepts.
                h.Msdb.Tables("sysjobs_ZENNOLIN_filter").Rows.RemoveAt(0)
            End SyncLock
            ClickForJob(main, "Nightly Load", main.btnStartJob)
            Harness.WaitFor(Function() Log(main).Contains("is not a valid job identifier."), "the refused start")
            Assert.True(h.Prompted("is not a valid job identifier."))
            ' The refusal comes before any monitoring begins.
            Assert.DoesNotContain("Monitoring thread starting.", Log(main))
            Harness.Click(main.btnRefresh)
            ' The grid drops from four rows to three once the refresh rereads the filter.
            Harness.WaitFor(Function() Grid(main, 1).Length = 3, "the refreshed list")
            Assert.DoesNotContain("Nightly Load", Grid(main, 1))
        End Using
    End Sub

    <Fact>
    Public Sub StartedJobIsFollowedToItsEnd()
        Using h As New Harness("operator")
            Dim main = Started(h)
            ' Answer is Yes by default, so the start confirmation is accepted without the test
            ' doing anything.
            ClickForJob(main, "Nightly Load", main.btnStartJob)
            Harness.WaitFor(Function() Log(main).Contains("Monitoring thread shutting down."), "the job to complete")
            Assert.Contains("Job Nightly Load completed.", Log(main))
            Dim text = Log(main)
            Assert.True(h.Prompted("Start the Nightly Load job?"))
            Assert.Contains("Starting job: Nightly Load", text)
            Assert.Contains("Job Nightly Load is running.", text)
            ' Step output is shown only for a failed job, as FailedJobShowsItsStepOutput checks.
            Assert.DoesNotContain("Output from", text)
            Assert.Equal("Succeeded", Grid(main, 5)(1))
            ' The single start adds exactly one row to the log table.
            Assert.Equal(1, h.Msdb.Tables("sysjobs_ZENNOLIN_log").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FailedJobShowsItsStepOutput()
        Using h As New Harness("operator")
            Dim main = Started(h)
            ClickForJob(main, "Refresh Reports", main.btnStartJob)
            Harness.WaitFor(Function() Log(main).Contains("Monitoring thread shutting down."), "the job to end")
            Dim text = Log(main)
            Assert.Contains("Output from [Refresh Reports]", text)
            Assert.Contains("Step: Build report", text)
            Assert.Contains("Report source missing", text)
            Assert.Equal("Failed", Grid(main, 5)(3))
        End Using
    End Sub

    <Fact>
    Public Sub RunningJobIsStoppedAndARepeatedStartIsRefused()
        Using h As New Harness("operator")
            Dim main = Started(h)
            ClickForJob(main, "Archive Logs", main.btnStartJob)
            Harness.WaitFor(Function() Log(main).Contains("Job Archive Logs is running."), "the job to run")
            ' A second start while the job runs is refused by the server and shown as a
            ' SQLServerAgent error prompt.
            ClickForJob(main, "Archive Logs", main.btnStartJob)
            Harness.WaitFor(Function() Log(main).Contains("refused because the job is already running"), "the refusal")
            Assert.True(h.Prompted("SQLServerAgent Error: Request to run job Archive Logs"))
            ClickForJob(main, "Archive Logs", main.btnStopJob)
            Harness.WaitFor(Function() Log(main).Contains("Monitoring thread shutting down."), "the job to end")
            Assert.Contains("Job Archive Logs completed.", Log(main))
            Assert.Contains("Stopping job: Archive Logs", Log(main))
            Assert.Equal("Canceled", Grid(main, 5)(0))
            ' The stop writes a row after the start's row, with ActionTypeID 2.
            Assert.Equal(2, h.Msdb.Tables("sysjobs_ZENNOLIN_log").Rows.Last()("ActionTypeID"))
        End Using
    End Sub

    <Fact>
    Public Sub F1ShowsTheHelpText()
        Using h As New Harness()
            Dim main = Started(h)
            ' &H100 is WM_KEYDOWN; BeginInvoke runs it on the UI thread without blocking the test
            ' while the help prompt is open.
            main.BeginInvoke(Sub() main.PreProcessMessage(Message.Create(main.Handle, &H100, New IntPtr(Keys.F1), IntPtr.Zero)))
            Harness.WaitFor(Function() h.Prompted("with the ability to start and stop SQL Server Agent Jobs."), "the help text")
        End Using
    End Sub
End Class
