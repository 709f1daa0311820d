Imports SQLServerJobs

''' <summary>
''' Drives the ManageJobs and ManageUsers forms opened from Main's buttons. Each form has an lstMSDB
''' list and an lstJC list; btnAdd moves the selected item from lstMSDB to lstJC, and btnRemove
''' moves it back. Tests follow the effect through Main's grid, a second Main signed in as another
''' login, and the Msdb tables, and the Theory repeats the user test for two server version strings.
''' </summary>
Public Class ManageTests

    Private Shared Function Items(list As ListBox) As String()
        ' GetItemText gives each item as the list displays it, so bound items compare by their
        ' shown text.
        Return Harness.OnUi(list, Function() list.Items.Cast(Of Object)().Select(Function(i) list.GetItemText(i)).ToArray())
    End Function

    Private Shared Sub MoveWith(list As ListBox, item As String, button As Button)
        ' The forms fill their lists after opening, so the item is waited for; otherwise
        ' FindStringExact would return -1 and leave nothing selected.
        Harness.WaitFor(Function() Items(list).Contains(item), item & " in the list")
        Harness.OnUi(list, Sub() list.SelectedIndex = list.FindStringExact(item))
        Harness.Click(button)
    End Sub

    <Fact>
    Public Sub ManageJobsMovesJobsInAndOutOfMainsGrid()
        Using h As New Harness()
            Dim main = MainTests.Started(h)
            Harness.Click(main.btnManageJobs)
            Dim mj = Harness.Find(Of ManageJobs)()
            MoveWith(mj.lstMSDB, "Rebuild Indexes", mj.btnAdd)
            Harness.WaitFor(Function() Items(mj.lstJC).Contains("Rebuild Indexes"), "the managed job")
            Assert.DoesNotContain("Rebuild Indexes", Items(mj.lstMSDB))
            Harness.Click(mj.btnDone)
            ' Done returns to Main, which reloads its grid, so the new job appears without a
            ' refresh click.
            Harness.WaitFor(Function() MainTests.Grid(main, 1).Contains("Rebuild Indexes"), "the job in Main's grid")

            Harness.Click(main.btnManageJobs)
            mj = Harness.Find(Of ManageJobs)()
            MoveWith(mj.lstJC, "Rebuild Indexes", mj.btnRemove)
            Harness.WaitFor(Function() Items(mj.lstMSDB).Contains("Rebuild Indexes"), "the job back in SQL Server Agent's list")
            Harness.Click(mj.btnDone)
            Harness.WaitFor(Function() Not MainTests.Grid(main, 1).Contains("Rebuild Indexes"), "the job to leave Main's grid")
        End Using
    End Sub

    <Fact>
    Public Sub AddWithNothingSelectedOnlyReloads()
        Using h As New Harness()
            Dim main = MainTests.Started(h)
            Harness.Click(main.btnManageJobs)
            Dim mj = Harness.Find(Of ManageJobs)()
            ' Rebuild Indexes is the only job not yet managed, so one item means the list has
            ' loaded.
            Harness.WaitFor(Function() Items(mj.lstMSDB).Length = 1, "the lists")
            Harness.OnUi(mj.lstMSDB, Sub() mj.lstMSDB.SelectedIndex = -1)
            Harness.Click(mj.btnAdd)
            Threading.Thread.Sleep(1000)
            ' The filter table still holds the same four rows, so nothing was added and no prompt
            ' appeared.
            Assert.Equal(4, h.Msdb.Tables("sysjobs_ZENNOLIN_filter").Rows.Count)
            Assert.Equal({"Rebuild Indexes"}, Items(mj.lstMSDB))
            Assert.Empty(h.Prompts)
        End Using
    End Sub

    <Fact>
    Public Sub ManageFormsReportAnUnreachableServer()
        Using h As New Harness()
            Dim main = MainTests.Started(h)
            h.StopListening()
            Harness.Click(main.btnManageJobs)
            ' Each form's error prompt names the method that failed; 90 seconds allows for the
            ' connection attempt to time out.
            Harness.WaitFor(Function() h.Prompted("ManageJobs.GetListOfMSDBJobs"), "Manage Jobs' error", 90)
            ' ManageJobs is closed first, so that it has left the screen before ManageUsers is
            ' opened.
            Harness.Click(Harness.Find(Of ManageJobs)().btnDone)
            Harness.Click(main.btnManageUsers)
            Harness.WaitFor(Function() h.Prompted("ManageUsers.GetListOfUsersFromDB"), "Manage Users' error", 90)
        End Using
    End Sub

    <Theory>
    <InlineData("10.50.1600.1")>
    <InlineData("11.0.2100.60")>
    Public Sub ManageUsersGrantsAndTakesBackJobControl(version As String)
        ' Version is set before the listener starts, so the program sees each version string from
        ' its first query.
        Using h As New Harness("dba", Sub(m) m.Version = version)
            Dim main = MainTests.Started(h)
            Harness.Click(main.btnManageUsers)
            Dim mu = Harness.Find(Of ManageUsers)()
            MoveWith(mu.lstMSDB, "STANDIN\clerk", mu.btnAdd)
            Harness.WaitFor(Function() Items(mu.lstJC).Contains("STANDIN\clerk"), "the clerk among the job control users")
            ' After the move the list holds both logins in name order.
            Assert.Equal({"STANDIN\clerk", "STANDIN\operator"}, Items(mu.lstJC))

            ' The clerk's own copy of the program can now start a job.
            Harness.SignIn("clerk")
            ' This second Main runs alongside the first and alongside ManageUsers on the one UI
            ' thread.
            Dim clerks = MainTests.Started(h)
            MainTests.ClickForJob(clerks, "Nightly Load", clerks.btnStartJob)
            ' ActionBy records the login that was signed in when the job was started.
            Harness.WaitFor(Function() h.Msdb.Tables("sysjobs_ZENNOLIN_log").Rows.Any(Function(r) r("ActionBy").ToString() = "STANDIN\clerk"), "the clerk's start")
            Harness.WaitFor(Function() MainTests.Log(clerks).Contains("Monitoring thread shutting down."), "the clerk's job to end")

            ' Connections opened after this point use dba again, so the removal is made with
            ' sysadmin rights.
            Harness.SignIn("dba")
            MoveWith(mu.lstJC, "STANDIN\clerk", mu.btnRemove)
            Harness.WaitFor(Function() Items(mu.lstMSDB).Contains("STANDIN\clerk"), "the clerk back among the principals")
            Harness.SignIn("clerk")
            Dim again = h.Show(Function() New Main)
            ' Without role membership the clerk's Main no longer sees the support objects and
            ' shows the plain-user warning.
            Harness.WaitFor(Function() MainTests.Log(again).Contains("WARNING - SUPPORT OBJECTS NOT FOUND IN MSDB"), "the clerk to lose job control")
            Assert.DoesNotContain(h.Prompts, Function(p) p.Contains("Exception"))
        End Using
    End Sub
End Class
