' Lets users start and stop SQL Server Agent jobs and watch them run from a Windows Forms window,
' limited to jobs listed in a filter table in msdb. Main_Load builds the connection string and
' starts two threads: Connect opens the shared connection and moves State forward through Invoke,
' while WaitForConnect polls State, checks that the support procedures exist (offering to create
' them when the user holds CONTROL on sysjobs) and loads the job list. JobList holds the jobs and
' is bound to the grid through bsAvailableJobs, and each job's status comes from one call to the
' status procedure. Starting or stopping a job launches MonitorProgress on a background thread,
' which polls every ten seconds until no job is active and logs history output for jobs that did
' not succeed. Work on the window from other threads goes through Invoke with the delegates
' declared near the end, and the mutex m keeps connection opening, list loading and status
' replacement from running at the same time.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports System.Threading

Public Class Main

    ''' <summary>
    ''' Wraps the list of jobs shown in the grid. Reset swaps in a new List object rather than
    ''' clearing the old one, so anything still bound to the old list keeps showing it until it is
    ''' rebound. This is why RefreshView clears the grid's DataSource before it reloads.
    ''' </summary>
    Private Class clsJobList
        Public Jobs As List(Of clsJob)
        Public Sub New()
            Jobs = New List(Of clsJob)
        End Sub
        ''' <summary>
        ''' After Reset, Jobs is an empty list that is a different object from the one
        ''' bsAvailableJobs may still hold as its DataSource.
        ''' </summary>
        Public Sub Reset()
            Jobs = New List(Of clsJob)
        End Sub
    End Class

    ''' <summary>
    ''' One row of the grid. Because the grid generates its columns from these public properties,
    ''' adding, removing or reordering properties shifts the column indexes that SetColumnWidths and
    ''' the start and stop buttons read.
    ''' </summary>
    Private Class clsJob
        Public Property JobID As Guid

        ''' <summary>
        ''' The name of the job
        ''' </summary>
        Public Property JobName As String

        ''' <summary>
        ''' Whether or not the job is enabled
        ''' </summary>
        Public Property Enabled As Boolean

        ''' <summary>
        ''' The description of the job
        ''' </summary>
        Public Property Description As String

        ''' <summary>
        ''' The date the job last executed
        ''' </summary>
        Public Property LastExecuted As DateTime

        ''' <summary>
        ''' The outcome of the last execution
        ''' </summary>
        Public Property LastOutcome As String


        ''' <summary>
        ''' The current status of the job
        ''' </summary>
        Public Property Status As clsJobStatus

        ''' <summary>
        ''' Reads the text kept by clsJobStatus. It is Nothing until a status whose enum setter has
        ''' run is assigned to Status.
        ''' </summary>
        Public ReadOnly Property CurrentStatus As String
            Get
                Return Status.current_execution_status
            End Get
        End Property

        ''' <summary>
        ''' Gives every new job a Status object, so CurrentStatus and MonitorProgress can read
        ''' Status before the first call to GetJobStatus has replaced it.
        ''' </summary>
        Public Sub New()
            Status = New clsJobStatus
        End Sub

        ''' <summary>
        ''' GetListOfJobs uses this overload. Its Description comes before IsEnabled, which is the
        ''' reverse of the six-argument overload below, so VB chooses between them by argument types
        ''' and count.
        ''' </summary>
        Public Sub New(ByVal JobID As Guid,
                   ByVal JobName As String,
                   ByVal Description As String,
                   ByVal IsEnabled As Boolean,
                   ByVal LastExecuted As DateTime)
            Me.New()
            Me.JobID = JobID
            Me.JobName = JobName
            Me.Description = Description
            Me.Enabled = IsEnabled
            Me.LastExecuted = LastExecuted
        End Sub

        ''' <summary>
        ''' Takes Enabled before Description and also sets LastOutcome. The order of arguments
        ''' differs from the five-argument overload, so swapping them at a call site changes which
        ''' overload is chosen.
        ''' </summary>
        Public Sub New(ByVal JobID As Guid,
                       ByVal JobName As String,
                       ByVal Enabled As Boolean,
                       ByVal Description As String,
                       ByVal LastExecuted As DateTime,
                       ByVal LastOutcome As String)
            Me.New()
            Me.JobID = JobID
            Me.JobName = JobName
            Me.Enabled = Enabled
            Me.Description = Description
            Me.LastExecuted = LastExecuted
            Me.LastOutcome = LastOutcome

        End Sub
    End Class

    ''' <summary>
    ''' Holds one row from the status procedure. Each numeric enum setter also fills in the matching
    ''' text property, so callers set the number and then read the text.
    ''' </summary>
    Public Class clsJobStatus
        Public Property JobID As Guid

        ''' <summary>
        ''' The step in the job at which execution will begin
        ''' </summary>
        Public Property StartStepID As Integer

        ''' <summary>
        ''' The last date and time the job was executed
        ''' </summary>
        Public Property last_run_date_time As DateTime

        ''' <summary>
        ''' The last run outcome enumerated value
        ''' </summary>
        ''' <remarks>0 = Failed
        ''' 1 = Succeeded
        ''' 2 = Retry
        ''' 3 = Canceled</remarks>
        Public WriteOnly Property last_run_outcome_enum As Integer
            Set(ByVal Value As Integer)
                ' Only the values 0 to 3 set the text, and any other value leaves last_run_outcome
                ' as it was. The status procedure returns 5 as a placeholder when a job has no row
                ' in sysjobservers, so in that case the outcome stays Nothing and MonitorProgress
                ' treats the job as not succeeded.
                Select Case Value
                    Case 0
                        last_run_outcome = "Failed"
                    Case 1
                        last_run_outcome = "Succeeded"
                    Case 2
                        last_run_outcome = "Retry"
                    Case 3
                        last_run_outcome = "Canceled"
                End Select
            End Set
        End Property

        ''' <summary>
        ''' The last run outcome string
        ''' </summary>
        Public Property last_run_outcome As String

        ''' <summary>
        ''' The current execution status in enumerated format
        ''' </summary>
        Private Property _current_execution_status_enum As Integer

        ''' <summary>
        ''' The current execution status
        ''' </summary>
        Public Property current_execution_status_enum As Integer
            Get
                Return _current_execution_status_enum
            End Get
            Set(ByVal Value As Integer)
                _current_execution_status_enum = Value
                ' The number is stored before the text is chosen, so a value outside 0 to 7 still
                ' updates the number but leaves the old text in place. For example, setting 4
                ' stores 4 and gives "Idle". UpdateJobStatus compares the stored number, not the
                ' text.
                Select Case Value
                    Case 0
                        current_execution_status = "Not Idle or Suspended"
                    Case 1
                        current_execution_status = "Executing"
                    Case 2
                        current_execution_status = "Waiting for thread"
                    Case 3
                        current_execution_status = "Between retries"
                    Case 4
                        current_execution_status = "Idle"
                    Case 5
                        current_execution_status = "Suspended"
                    Case 6
                        current_execution_status = "Unknown"
                    Case 7
                        current_execution_status = "Performing cleanup"
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Normally written only through current_execution_status_enum. Setting it directly lets
        ''' the number and the text disagree.
        ''' </summary>
        Public Property current_execution_status As String

        ''' <summary>
        ''' The step currently executing, or most recently executed
        ''' </summary>
        Public Property current_execution_step As Integer

        ''' <summary>
        ''' The name of the currently executing or most recently executed step
        ''' </summary>
        Public Property current_execution_step_name As String

        ''' <summary>
        ''' If the jobs failed, the current retry attempt
        ''' </summary>
        Public Property current_retry_attempt As Integer
    End Class

    ''' <summary>
    ''' Filled by GetLastHistoryItem from the job outcome procedure, in that procedure's column
    ''' order: job id, job name, step name, message.
    ''' </summary>
    Private Class clsHistoryItem
        ''' <summary>
        ''' The JobID
        ''' </summary>
        Public Property JobID As Guid

        ''' <summary>
        ''' The job name
        ''' </summary>
        Public Property JobName As String
        ''' <summary>
        ''' The step name
        ''' </summary>
        Public Property StepName As String
        ''' <summary>
        ''' The message (output from the step)
        ''' </summary>
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Read from the settings when the form object is built. Main_Load replaces it with the default
    ''' server when the setting is empty, and btnServerSave_Click replaces it before the restart.
    ''' </summary>
    Dim sSQLServer As String = My.Settings.JobServer
    ''' <summary>
    ''' The single connection used by Connect, ValidateMSDB, GetListOfJobs, GetJobStatus and the
    ''' start and stop buttons, on whichever thread calls them. MultipleActiveResultSets is off, so
    ''' only one reader can be open on it at a time.
    ''' </summary>
    Private cConnection As New SqlConnection
    Private WithEvents tConnectionThread As Thread
    Private WithEvents tConnectionWaiter As Thread
    ''' <summary>
    ''' MonitorProgress runs on this thread. The start and stop buttons create a new one only when
    ''' it is Nothing or no longer alive, so at most one monitor runs at a time.
    ''' </summary>
    Private WithEvents tMonitor As Thread
    ''' <summary>
    ''' Connect holds it while the connection opens, GetListOfJobs holds it for each row it adds,
    ''' and UpdateJobStatus holds it while it replaces a status. A Mutex belongs to the thread that
    ''' acquired it, so each WaitOne must be released on the same thread.
    ''' </summary>
    Private m As New Mutex
    ''' <summary>
    ''' Sits between JobList.Jobs and the grid. ResetBindings(False) on it makes the grid re-read
    ''' the values without regenerating its columns.
    ''' </summary>
    Private bsAvailableJobs As New BindingSource

    ''' <summary>
    ''' Starts as NotConnected (0). Code elsewhere compares it with &gt; and &lt;, so the order of
    ''' States matters.
    ''' </summary>
    Private State As States
    Private JobList As New clsJobList

    Private mu As ManageUsers
    Private mj As ManageJobs


    ' Mono does not raise HelpRequested for F1 (on Windows the window system does), so Main raises it.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData = Keys.F1 Then
            OnHelpRequested(New HelpEventArgs(MousePosition))
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Shows a fixed help text in a message box. ProcessCmdKey raises this event for F1 on every
    ''' platform, so this is the only place the help text is shown.
    ''' </summary>
    Private Sub Main_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        Dim sHelp As String = "The ZENNOLIN SQL Server Job Control app provides users who are not a member of " & vbCrLf _
            & "the DBA Group with the ability to start and stop SQL Server Agent Jobs." & vbCrLf _
            & vbCrLf _
            & vbCrLf _
            & "When the app loads, it looks for the required tables and stored procedures in" & vbCrLf _
            & "the msdb database of the specified server.  The server name is stored in the" & vbCrLf _
            & "AlreMex.exe.config in the user's profile directory" & vbCrLf _
            & "and is configurable by a member of the DBA Group via the app interface." & vbCrLf _
            & vbCrLf _
            & "You must create logins at the server instance level, and add them as users" & vbCrLf _
            & "to the msdb database.  Users of the msdb database are shown in the" & vbCrLf _
            & """Manage Users"" screen, available to members of the DBA Group."
        MsgBox(sHelp)

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It resets the admin controls, picks the server, builds the connection
    ''' string and hands the rest of start-up to two threads, so the window appears without waiting
    ''' for the connection.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        ' The admin controls start hidden. Only ValidateMSDB shows them, and only when the caller
        ' holds CONTROL on dbo.sysjobs.
        btnRebuildObjects.Visible = False
        lblRebuild.Visible = False

        EnableManageUsers(False)

        EnableManageJobs(False)

        EnableManageServer(False)

        Me.Text = "ZENNOLIN SQL Server Job Control v" & My.Application.Info.Version.ToString
        UpdateStatus(Me.Text & " (by Jordan Blake) starting up...", True)
        lblWelcome.Text = "Welcome to the ZENNOLIN SQL Server Job Control App which allows you to start and stop SQL Server Agent Jobs."

        ' An empty or missing server setting falls back to JobServerDefault and is copied into
        ' sSQLServer, which was read before this fallback ran.
        If My.Settings.JobServer Is Nothing OrElse My.Settings.JobServer = "" Then
            My.Settings.JobServer = My.Settings.JobServerDefault
            sSQLServer = My.Settings.JobServer
        End If

        UpdateStatus("Connecting...", False)

        ' When even the default is empty, no thread is started and the server name box is shown so
        ' the user can enter a server and restart through btnServerSave_Click.
        If sSQLServer Is Nothing OrElse sSQLServer = "" Then
            MsgBox("Server name has not been specified in the application settings.", vbExclamation)
            EnableServerName(True)
            Return

        End If

        ' Builds a connection to msdb with Windows authentication, a 30-second timeout and pooling
        ' turned off, so closing the connection really ends the session. The application and
        ' workstation names are sent so the session can be identified on the server.
        Dim CBuilder As New SqlConnectionStringBuilder

        With CBuilder
            .ApplicationName = My.Application.Info.ProductName
            .ConnectTimeout = 30
            .DataSource = sSQLServer
            .InitialCatalog = "msdb"
            .IntegratedSecurity = True
            .MultipleActiveResultSets = False
            .Pooling = False
            .WorkstationID = My.Computer.Name
        End With

        ' Closes any earlier session before the connection string is replaced. ConnectionString
        ' can only be changed while the connection is closed.
        If Not cConnection Is Nothing AndAlso (cConnection.State <> ConnectionState.Closed) Then
            cConnection.Close()
        End If

        cConnection.ConnectionString = CBuilder.ConnectionString

        ' Connect does the blocking Open on its own thread. WaitForConnect waits for State to move
        ' past Connecting and then does the validation and the list load, so neither blocks the UI
        ' thread.
        tConnectionThread = New Thread(AddressOf Connect)
        tConnectionThread.Start()
        tConnectionWaiter = New Thread(AddressOf WaitForConnect)
        tConnectionWaiter.Start()

    End Sub

    ''' <summary>
    ''' Runs on tConnectionThread. It reports its outcome only through Connected() or Failed(),
    ''' which set State on the UI thread, and that is what ends the polling loop in WaitForConnect.
    ''' </summary>
    Private Sub Connect()

        ' Holds m for the whole open, so GetListOfJobs and UpdateJobStatus, which wait on the same
        ' mutex, cannot run their guarded steps while the connection is opening.
        m.WaitOne()

        With cConnection
            Try
                ' Does nothing when no server is set, which leaves State unchanged.
                If Not (.DataSource Is Nothing) AndAlso Not (.DataSource = "") Then
                    .Open()
                    If cConnection.State = ConnectionState.Open Then
                        Connected()
                    End If
                End If
            Catch ex As SqlException When ex.Number = 18456

                ' 18456 is SQL Server's login-failed error, reported with its message alone. Every
                ' other error, such as an unreachable server, is reported by the handler below.
                MsgBox("Cannot connect to " & sSQLServer & " - " & ex.Message, vbCritical)
                Failed()

            Catch ex As Exception
                MsgBox("An error occurred connecting to the SQL Server: " & .DataSource & vbCrLf & vbCrLf & ex.ToString, vbCritical)
                Failed()

            End Try
        End With

        ' Released on the same thread that acquired it, after both the success and the failure
        ' paths.
        m.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Runs on tConnectionWaiter. After the connection settles it calls ValidateMSDB and
    ''' GetListOfJobs on this thread, so those methods reach the window only through Invoke.
    ''' </summary>
    Private Sub WaitForConnect()
        Dim dStart As DateTime = DateTime.Now
        Dim iCount As Integer = 0

        ' The loop ends once State passes Connecting, which happens when Connected() or Failed()
        ' has run. Sleep(0) only gives up the rest of the time slice, so the thread keeps checking
        ' without pausing.
        Do Until State > States.Connecting
            If (DateTime.Now >= DateAdd(DateInterval.Second, 1, dStart)) Then
                dStart = DateTime.Now
                iCount += 1
                ' iCount rises once a second, and Mod 10 gives 1 to 9 dots and then none on every
                ' tenth second. For example, after 12 seconds there are two dots. Log is False, so
                ' these lines are not added to the action log.
                UpdateStatus("Connecting " & StrDup(iCount Mod 10, "."), False)
            End If
            Thread.Sleep(0)
        Loop

        ' Only a successful connection goes on, and FailedConnection ends here. The job list is
        ' loaded only when ValidateMSDB confirms, or has just created, all four support
        ' procedures.
        If State = States.Connected Then
            If ValidateMSDB() Then
                GetListOfJobs()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so State is already Connected on the UI thread before Connect goes on
    ''' to release the mutex. WaitForConnect sees the new State on its next check.
    ''' </summary>
    Private Sub Connected()

        If Me.InvokeRequired Then
            Me.Invoke(New ConnectedDelegate(AddressOf Connected))
        Else
            UpdateStatus("Connected to " & cConnection.DataSource)
            State = States.Connected

        End If

    End Sub

    Private Sub Disconnected()

        If Me.InvokeRequired Then
            Me.Invoke(New DisconnectedDelegate(AddressOf Disconnected))

        Else
            UpdateStatus("Disconnected from " & cConnection.DataSource)
            State = States.NotConnected

        End If


    End Sub

    Private Sub Failed()

        If Me.InvokeRequired Then
            Me.Invoke(New FailedDelegate(AddressOf Failed))

        Else
            UpdateStatus("Failed connecting to " & cConnection.DataSource)
            State = States.FailedConnection

        End If


    End Sub

    ''' <summary>
    ''' Can be called from any thread. Invoke passes the two arguments as an object array that
    ''' matches UpdateStatusDelegate, and Log defaults to True.
    ''' </summary>
    Private Sub UpdateStatus(ByVal StatusText As String, Optional Log As Boolean = True)
        If Me.InvokeRequired Then
            Me.Invoke(New UpdateStatusDelegate(AddressOf UpdateStatus), {StatusText, Log})
        Else
            ' The status label shows only messages that begin with "Connected". Every other
            ' message reaches the window only through the action log, and only when Log is True.
            If StatusText.StartsWith("Connected") Then
                lblStatus.Text = StatusText
            End If

            If Log Then
                ' "HH" is the 24-hour clock, so entries at 01:15 and 13:15 can be told apart.
                txtActionLog.AppendText(Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & " - " & StatusText & vbCrLf)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Assigning the function name sets the default result, so the not-connected path falls through
    ''' and returns False.
    ''' </summary>
    Private Function ValidateMSDB() As Boolean
        ValidateMSDB = False

        Dim bHasListOfJobs As Boolean = False
        Dim bHasEndJob As Boolean = False
        Dim bHasStartJob As Boolean = False
        Dim bHasStatus As Boolean = False
        Dim bHasControlPerms As Boolean = False

        ' Any state after NotConnected passes this check, because it compares the enum order.
        If State > States.NotConnected Then



            ' Each of the first four rows pairs a procedure name with its OBJECT_ID, or with 0
            ' when the procedure is missing. The last row counts the CONTROL permissions the
            ' caller holds on dbo.sysjobs. For example, if the stop procedure is missing, its row
            ' holds 0 and bHasEndJob stays False.
            Using cmd As New SqlCommand("SELECT ObjectName = 'dbo.cp_s_ZENNOLIN_job_list', ObjectID = COALESCE(OBJECT_ID('dbo.cp_s_ZENNOLIN_job_list'), 0) " & vbCrLf &
                                        "UNION ALL " & vbCrLf &
                                        "SELECT 'dbo.cp_s_ZENNOLIN_job_status', COALESCE(OBJECT_ID('dbo.cp_s_ZENNOLIN_job_status'), 0) " & vbCrLf &
                                        "UNION ALL " & vbCrLf &
                                        "SELECT 'dbo.cp_e_ZENNOLIN_stop_job', COALESCE(OBJECT_ID('dbo.cp_e_ZENNOLIN_stop_job'), 0) " & vbCrLf &
                                        "UNION ALL " & vbCrLf &
                                        "SELECT 'dbo.cp_e_ZENNOLIN_start_job', COALESCE(OBJECT_ID('dbo.cp_e_ZENNOLIN_start_job'), 0) " & vbCrLf &
                                        "UNION ALL " & vbCrLf &
                                        "SELECT 'ControlPermissions', (SELECT COUNT(1) FROM sys.fn_my_permissions('dbo.sysjobs', 'OBJECT') p WHERE p.permission_name = 'CONTROL');", cConnection)
                With cmd
                    Dim sdr As SqlDataReader = .ExecuteReader
                    With sdr
                        While .Read
                            Dim sObjectName As String = .GetValue(0).ToString

                            ' The cases must match the names in the query text exactly. A row with
                            ' any other name is ignored, so renaming an object means changing both
                            ' places.
                            Select Case sObjectName
                                Case "dbo.cp_s_ZENNOLIN_job_list"
                                    If .GetInt32(1) <> 0 Then bHasListOfJobs = True

                                Case "dbo.cp_s_ZENNOLIN_job_status"
                                    If .GetInt32(1) <> 0 Then bHasStatus = True

                                Case "dbo.cp_e_ZENNOLIN_stop_job"
                                    If .GetInt32(1) <> 0 Then bHasEndJob = True

                                Case "dbo.cp_e_ZENNOLIN_start_job"
                                    If .GetInt32(1) <> 0 Then bHasStartJob = True

                                Case "ControlPermissions"
                                    If .GetInt32(1) <> 0 Then bHasControlPerms = True

                            End Select
                        End While
                        .Close()
                    End With
                End With

            End Using

            ' The admin controls are shown before the check for support objects, so an admin sees
            ' them even when the objects still have to be created.
            If bHasControlPerms Then
                UpdateStatus("Running in Administrator View")
                EnableServerName(True)
                EnableRebuildObjectsButton(True)
                EnableManageUsers(True)
                EnableManageJobs(True)
                EnableManageServer(True)

            End If

            ' All four procedures must exist before True is returned, and only True lets
            ' WaitForConnect load the job list.
            If bHasListOfJobs And bHasStatus And bHasEndJob And bHasStartJob Then
                UpdateStatus("Support objects detected.")
                Return True

            Else
                ' A user without CONTROL gets only a log warning and no list. An admin is asked
                ' whether to create the objects. This prompt appears on the waiter thread, and its
                ' answer decides whether the list loads.
                If Not bHasControlPerms Then
                    UpdateStatus("WARNING - SUPPORT OBJECTS NOT FOUND IN MSDB - PLEASE CONTACT THE DBA DEPARTMENT!")
                    Return False
                ElseIf MsgBox("Support objects were not detected in MSDB.  You have admin rights, and can create these objects automatically." & vbCrLf & vbCrLf _
                       & "Create the required objects in MSDB on " & sSQLServer & "?", vbYesNo Or vbQuestion) = vbYes Then

                    Return CreateSupportObjects()
                Else
                    Return False
                End If
            End If

        End If

    End Function

    ''' <summary>
    ''' Shows or hides the server name box, its label and the save button, and moves to the UI
    ''' thread first when it is called from another thread.
    ''' </summary>
    Private Sub EnableServerName(Enable As Boolean)

        If Me.InvokeRequired Then
            Me.Invoke(New EnableServerNameDelegate(AddressOf EnableServerName), {Enable})
        Else
            txtServerName.Visible = Enable
            lblServerName.Visible = Enable
            btnServerSave.Visible = Enable

        End If


    End Sub

    Private Sub EnableManageUsers(ByVal Enable As Boolean)

        If Me.InvokeRequired Then
            Me.Invoke(New EnableManageUsersDelegate(AddressOf EnableManageUsers), {Enable})
        Else
            btnManageUsers.Visible = Enable

        End If

    End Sub

    Private Sub EnableManageJobs(Enable As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New EnableManageJobsDelegate(AddressOf EnableManageJobs), {Enable})
        Else
            btnManageJobs.Visible = Enable

        End If

    End Sub

    ''' <summary>
    ''' Toggles the same three controls as EnableServerName, so whichever of the two runs last
    ''' decides whether they are visible.
    ''' </summary>
    Private Sub EnableManageServer(Enable As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New EnableManageServerDelegate(AddressOf EnableManageServer), {Enable})
        Else
            txtServerName.Visible = Enable
            lblServerName.Visible = Enable
            btnServerSave.Visible = Enable

        End If

    End Sub

    ''' <summary>
    ''' Shows or hides the rebuild button together with its label, moving to the UI thread first
    ''' when needed.
    ''' </summary>
    Private Sub EnableRebuildObjectsButton(ByVal Enable As Boolean)

        If Me.InvokeRequired Then
            Me.Invoke(New EnableRebuildObjectsButtonDelegate(AddressOf EnableRebuildObjectsButton), {Enable})
        Else
            btnRebuildObjects.Visible = Enable
            lblRebuild.Visible = Enable

        End If

    End Sub


    ''' <summary>
    ''' Runs one statement on the shared connection and turns any exception into a message box and
    ''' False. CreateSupportObjects relies on this to stop its chain at the first failure.
    ''' </summary>
    Private Function ExecuteNonQuery(ByVal SQLStatement As String) As Boolean

        Dim cmd As New SqlCommand
        cmd.Connection = cConnection
        cmd.CommandText = SQLStatement

        Try
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Left puts the text on the left and appends the padding, and Right puts the padding in front.
    ''' For example, PadString("ab", 5) gives "ab   ", while Right gives "   ab". Length must be at
    ''' least Len(Input), and Len(Nothing) is 0.
    ''' </summary>
    Friend Shared Function PadString(ByVal Input As String,
                                     ByVal Length As Integer,
                                     Optional ByVal Direction As PadDirection = PadDirection.Left,
                                     Optional ByVal PadChar As Char = " "c) As String

        ' When Length is smaller than the input's length, the count is negative and the String
        ' constructor throws ArgumentOutOfRangeException.
        Dim sPadding As String = New String(PadChar, Length - Len(Input))

        If Direction = PadDirection.Left Then
            Return Input & sPadding
        End If

        Return sPadding & Input

    End Function

    Friend Enum PadDirection
        Left
        Right
    End Enum

    ''' <summary>
    ''' Called from the waiter thread at start-up and from RefreshView on the UI thread. It reads
    ''' the job-list procedure into a new JobList and then passes to UpdateAvailableJobsList for the
    ''' status of each job and the grid binding.
    ''' </summary>
    Public Sub GetListOfJobs()

        ' Connected, Ready and HasListOfJobs are accepted, so the list can be loaded again after
        ' the first load. Every other state only logs a warning.
        If State = States.Connected Or State = States.HasListOfJobs Or State = States.Ready Then

            ' Reset gives a new list object. The grid only picks it up when
            ' UpdateAvailableJobsList takes its binding branch, which needs DataSource to be
            ' Nothing.
            JobList.Reset()

            Using cmd As New SqlCommand("EXEC dbo.cp_s_ZENNOLIN_job_list;", cConnection)
                Dim sdr As SqlDataReader = cmd.ExecuteReader

                With sdr
                    While .Read
                        ' Each row is added while holding m, the same mutex Connect and
                        ' UpdateJobStatus hold, so adding a job and replacing a status never
                        ' interleave.
                        m.WaitOne()
                        Dim gJobID As Guid
                        Dim sJobName, sJobDescription As String
                        Dim bEnabled As Boolean
                        Dim dLastExecuted As DateTime

                        sJobName = ""
                        sJobDescription = ""

                        ' The column order is the job-list procedure's SELECT: 0 JobID, 1 JobName,
                        ' 2 JobDescription, 3 IsEnabled, 4 LastRunDate. A NULL column leaves its
                        ' default: Guid.Empty, an empty string, False or DateTime.MinValue.
                        If Not .IsDBNull(0) Then
                            gJobID = .GetGuid(0)
                        End If

                        If Not .IsDBNull(1) Then
                            sJobName = .GetString(1)
                        End If

                        If Not .IsDBNull(2) Then
                            sJobDescription = .GetString(2)
                        End If

                        If Not .IsDBNull(3) Then
                            bEnabled = .GetBoolean(3)
                        End If

                        If Not .IsDBNull(4) Then
                            dLastExecuted = .GetDateTime(4)
                        End If

                        ' Uses the five-argument constructor, whose order is id, name,
                        ' description, enabled flag, last run.
                        JobList.Jobs.Add(New clsJob(gJobID, sJobName, sJobDescription, bEnabled, dLastExecuted))
                        m.ReleaseMutex()


                    End While

                    .Close()

                End With

                ' Marks that a list has been read. The guard at the top still accepts this state
                ' for later refreshes.
                State = States.HasListOfJobs

            End Using

            UpdateStatus("List of SQL Server Agent Jobs obtained.")

            ' An empty result still counts as a successful load, and only a warning is logged.
            If JobList.Jobs.Count = 0 Then
                UpdateStatus("WARNING - NO JOBS FOUND - please check the contents of msdb.dbo.sysjobs_ZENNOLIN_filter for valid JobIDs.")
            End If


            ' Moves to the UI thread, fetches the status of each job and binds or refreshes the
            ' grid. LastExecuted from the list is replaced there by the status procedure's last
            ' run time.
            UpdateAvailableJobsList()

        Else
            UpdateStatus("WARNING:  NOT CONNECTED!")

        End If

    End Sub

    ''' <summary>
    ''' Always returns a new object. When the state check fails or the procedure returns no row,
    ''' JobID is Guid.Empty, the status number is 0 and its text is Nothing, because the enum setter
    ''' never ran.
    ''' </summary>
    Public Function GetJobStatus(ByVal JobID As Guid) As clsJobStatus
        Dim js As New clsJobStatus

        If State > States.NotConnected Then
            Using cmd As New SqlCommand("EXEC dbo.cp_s_ZENNOLIN_job_status @JobID;", cConnection)

                ' The Guid is sent as a uniqueidentifier parameter. The procedure raises an error
                ' of severity 11 when the id is not in the filter table, which arrives here as a
                ' SqlException.
                cmd.Parameters.Add(New SqlParameter("@JobID", JobID))

                Dim sdr As SqlDataReader = cmd.ExecuteReader()

                With sdr
                    While .Read
                        If Not .IsDBNull(0) Then
                            js.JobID = .GetGuid(0)
                        End If

                        ' Columns 1 to 3 (name, enabled, description) are skipped. The list
                        ' already holds them, and clsJobStatus has no fields for them.
                        If Not .IsDBNull(4) Then
                            js.StartStepID = .GetInt32(4)
                        End If

                        If Not .IsDBNull(5) Then
                            js.last_run_date_time = .GetDateTime(5)
                        End If

                        If Not .IsDBNull(6) Then
                            js.last_run_outcome_enum = .GetInt32(6)
                        End If

                        ' A NULL status is treated as 4 (Idle), which MonitorProgress counts as
                        ' not running.
                        If Not .IsDBNull(7) Then
                            js.current_execution_status_enum = .GetInt32(7)
                        Else
                            js.current_execution_status_enum = 4 ' Idle
                        End If

                        If Not .IsDBNull(8) Then
                            js.current_execution_step = .GetInt32(8)
                        End If

                        If Not .IsDBNull(9) Then
                            js.current_execution_step_name = .GetString(9)
                        End If

                        If Not .IsDBNull(10) Then
                            js.current_retry_attempt = .GetInt32(10)
                        End If

                    End While
                    .Close()
                End With
            End Using
        End If

        Return js
    End Function


    Public Delegate Sub UpdateAvailableJobsListDelegate()
    ''' <summary>
    ''' Always does its work on the UI thread. It refreshes every job's status and then either
    ''' refreshes the existing binding or binds the grid to the current JobList.
    ''' </summary>
    Public Sub UpdateAvailableJobsList()
        If Me.InvokeRequired Then
            Me.Invoke(New UpdateAvailableJobsListDelegate(AddressOf UpdateAvailableJobsList))
        Else
            ' Makes one status call per job on the UI thread. For example, 20 jobs mean 20 calls
            ' to the procedure on each refresh, and each change of status seen by UpdateJobStatus
            ' triggers another full pass.
            For Each job As clsJob In JobList.Jobs
                job.Status = GetJobStatus(job.JobID)
                job.LastOutcome = job.Status.last_run_outcome
                job.LastExecuted = job.Status.last_run_date_time
            Next job

            ' A grid that is already bound only re-reads its values. The other branch runs on the
            ' first load and after RefreshView has set DataSource to Nothing, and it binds to
            ' whichever list object JobList holds now.
            If Not (dgvAvailableJobs.DataSource Is Nothing) Then
                bsAvailableJobs.ResetBindings(False)
            Else
                ' Columns are cleared and then generated from clsJob's public properties, which
                ' SetColumnWidths expects.
                dgvAvailableJobs.Columns.Clear()
                dgvAvailableJobs.RowHeadersVisible = False
                dgvAvailableJobs.AutoGenerateColumns = True
                bsAvailableJobs.DataSource = JobList.Jobs
                dgvAvailableJobs.DataSource = bsAvailableJobs

                SetColumnWidths()

                If dgvAvailableJobs.Rows.Count > 0 Then
                    Dim e As New DataGridViewCellEventArgs(dgvAvailableJobs.Rows(dgvAvailableJobs.Rows.Count - 1).Cells.Count - 1, dgvAvailableJobs.Rows.Count - 1)
                    dgvAvailableJobs_RowLeave(Nothing, e)
                End If
            End If

            UpdateStatus("Status of jobs updated.")
        End If

    End Sub

    ''' <summary>
    ''' Called after the first binding and on every resize. It does nothing until the grid has a
    ''' data source and columns.
    ''' </summary>
    Private Sub SetColumnWidths()
        If Not dgvAvailableJobs Is Nothing Then
            If Not dgvAvailableJobs.DataSource Is Nothing Then
                ' The indexes 0 to 7 assume the eight columns generated from clsJob's properties
                ' in declaration order: JobID, JobName, Enabled, Description, LastExecuted,
                ' LastOutcome, Status and CurrentStatus.
                If dgvAvailableJobs.ColumnCount > 0 Then
                    ' JobID and the Status object are hidden. The start and stop buttons still
                    ' read JobID from the hidden cell 0.
                    dgvAvailableJobs.Columns(0).Visible = False
                    ' The widths are fractions of the grid's client width and add up to 0.95. For
                    ' example, at 1000 pixels the visible columns get 180, 70, 300, 150, 150 and
                    ' 100.
                    dgvAvailableJobs.Columns(1).Width = CInt(0.18 * dgvAvailableJobs.ClientSize.Width)
                    dgvAvailableJobs.Columns(2).Width = CInt(0.07 * dgvAvailableJobs.ClientSize.Width)
                    dgvAvailableJobs.Columns(3).Width = CInt(0.3 * dgvAvailableJobs.ClientSize.Width)
                    dgvAvailableJobs.Columns(4).Width = CInt(0.15 * dgvAvailableJobs.ClientSize.Width)
                    dgvAvailableJobs.Columns(5).Width = CInt(0.15 * dgvAvailableJobs.ClientSize.Width)
                    dgvAvailableJobs.Columns(6).Visible = False
                    dgvAvailableJobs.Columns(7).Width = CInt(0.1 * dgvAvailableJobs.ClientSize.Width)
                End If
            End If
        End If
    End Sub

    Public Delegate Sub UpdateJobStatusDelegate(ByVal JobID As Guid)
    ''' <summary>
    ''' iPreviousStatus holds the status number from before the refresh. The whole list is
    ''' refreshed only when the new number differs, and that refresh is also what updates
    ''' LastOutcome for MonitorProgress once a job finishes.
    ''' </summary>
    Public Sub UpdateJobStatus(ByVal JobID As Guid)
        If Me.InvokeRequired Then
            Me.Invoke(New UpdateJobStatusDelegate(AddressOf UpdateJobStatus), {JobID})

        Else
            ' A linear search by JobID, with -1 meaning that no job in the current list has that
            ' id.
            Dim iJobIndex As Integer = -1
            Dim iPreviousStatus As Integer
            For i As Integer = 0 To JobList.Jobs.Count - 1
                If JobList.Jobs(i).JobID = JobID Then
                    iJobIndex = i
                    Exit For
                End If
            Next
            ' A job that a refresh has taken off the list is no longer shown, so nothing is updated.
            If iJobIndex = -1 Then Exit Sub
            ' The old number has to be read before the status object is replaced, because the
            ' comparison below reads the new one.
            iPreviousStatus = JobList.Jobs(iJobIndex).Status.current_execution_status_enum

            ' The replacement is done under m, so it cannot interleave with GetListOfJobs adding
            ' rows or with Connect opening the connection.
            m.WaitOne()
            JobList.Jobs(iJobIndex).Status = GetJobStatus(JobID)
            m.ReleaseMutex()
            ' For example, a job that goes from 1 (Executing) to 4 (Idle) triggers a full refresh,
            ' while one that stays at 1 does not.
            If Not JobList.Jobs(iJobIndex).Status.current_execution_status_enum = iPreviousStatus Then
                UpdateAvailableJobsList()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Clears the selection on every other row and selects the entered row, so exactly one row is
    ''' selected, which is what the start and stop buttons require.
    ''' </summary>
    Private Sub dgvAvailableJobs_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAvailableJobs.RowEnter
        Dim i As Integer

        For i = 0 To dgvAvailableJobs.Rows.Count - 1
            If Not i = e.RowIndex Then
                dgvAvailableJobs.Rows(i).Selected = False
            End If
        Next

        dgvAvailableJobs.Rows(e.RowIndex).Selected = True

    End Sub

    Private Sub dgvAvailableJobs_RowLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAvailableJobs.RowLeave

    End Sub

    ''' <summary>
    ''' Asks for confirmation, runs the start procedure for the selected job, marks it as executing
    ''' in JobList and makes sure the monitor thread is running.
    ''' </summary>
    Private Sub btnStartJob_Click(sender As Object, e As EventArgs) Handles btnStartJob.Click

        ' Nothing happens unless exactly one row is selected.
        If dgvAvailableJobs.SelectedRows.Count = 1 Then
            ' Cell 1 is JobName and cell 0 is the hidden JobID, following the column order that
            ' SetColumnWidths also assumes.
            Dim sJobName As String = dgvAvailableJobs.SelectedRows(0).Cells(1).Value.ToString()

            Dim jid As Guid = CType(dgvAvailableJobs.SelectedRows(0).Cells(0).Value, Guid)

            If MsgBox("Start the " & sJobName & " job?", vbQuestion Or vbYesNo) = vbYes Then

                ' With no connection, the confirmation is answered but nothing runs.
                If State > States.NotConnected Then

                    Using cmd As New SqlCommand("EXEC dbo.cp_e_ZENNOLIN_start_job @JobID;", cConnection)
                        cmd.Parameters.Add(New SqlParameter("@JobID", jid))
                        cmd.CommandType = CommandType.Text

                        UpdateStatus("Starting job: " & sJobName)

                        Try
                            cmd.ExecuteNonQuery()


                        Catch ex As SqlException
                            ' Class 16, number 22022 is SQL Server Agent refusing the request, as
                            ' for a job that is already running, which is still monitored below.
                            ' Any other SqlException, such as an invalid job identifier or a
                            ' permission error, means the job did not start, so it is shown and
                            ' logged and nothing is monitored.
                            If ex.Class = 16 And ex.Number = 22022 Then
                                MsgBox(ex.Message, vbExclamation)
                                UpdateStatus(ex.Message)
                            Else
                                MsgBox(ex.Message, vbCritical)
                                UpdateStatus(ex.Message)
                                Return
                            End If

                        Catch ex As Exception
                            MsgBox(ex.ToString, vbCritical)
                            UpdateStatus(ex.ToString)
                        End Try

                        ' Blocks the UI thread for one second before the status is read again.
                        Thread.Sleep(1000)
                        GetJobStatus(jid)
                        ' Setting the number to 1 (Executing) makes MonitorProgress poll this job
                        ' even before the agent reports it running. The list entry is found by the
                        ' selected row's index, which relies on the grid rows being in the same
                        ' order as JobList.Jobs.
                        JobList.Jobs(dgvAvailableJobs.SelectedRows(0).Index).Status.current_execution_status_enum = 1

                        ' Only one monitor thread runs at a time, and a running monitor picks up
                        ' the newly started job on its next pass through the list.
                        If tMonitor Is Nothing OrElse Not tMonitor.IsAlive Then
                            tMonitor = New Thread(AddressOf MonitorProgress)
                            tMonitor.Start()
                        End If

                    End Using
                End If
            End If
        End If

    End Sub

    Private Delegate Sub ResetMyBindingsDelegate()
    ''' <summary>
    ''' Lets the monitor thread ask the UI thread to re-read the bound values.
    ''' </summary>
    Private Sub ResetMyBindings()
        If Me.InvokeRequired Then
            Me.Invoke(New ResetMyBindingsDelegate(AddressOf ResetMyBindings))
        Else
            bsAvailableJobs.ResetBindings(False)
        End If
    End Sub

    ''' <summary>
    ''' Runs on tMonitor. Each pass refreshes the grid, re-reads the status of every job that looks
    ''' active, logs running jobs and logs finished ones. It returns only after a pass finds no
    ''' active job.
    ''' </summary>
    Public Sub MonitorProgress()
        Dim bContinue As Boolean = True
        UpdateStatus("Monitoring thread starting.")

        ' bContinue is cleared at the start of each pass and set again by any job that is still
        ' active, so a pass with no active jobs is the last one.
        Do While bContinue = True
            ResetMyBindings()
            bContinue = False

            ' JobList.Jobs is read from this background thread while the UI thread may also use
            ' it.
            For Each job As clsJob In JobList.Jobs
                ' Active means any status other than 0 and 4. For example, 1 (Executing), 2, 3, 5
                ' (Suspended), 6 and 7 are all polled, while a job at 4 (Idle) is skipped.
                If Not (job.Status.current_execution_status_enum = 0) And Not (job.Status.current_execution_status_enum = 4) Then
                    UpdateJobStatus(job.JobID)
                    ' job refers to the same object that UpdateJobStatus updated by index, so its
                    ' Status here is the newly read one.
                    If Not (job.Status.current_execution_status_enum = 0) And Not (job.Status.current_execution_status_enum = 4) Then
                        bContinue = True
                        UpdateStatus("Job " & job.JobName & " is running.")

                    Else
                        ' LastOutcome is set by UpdateAvailableJobsList, which runs when the
                        ' status number changed. Any value other than "Succeeded", including
                        ' Nothing, leads to the latest history entry being logged.
                        If Not (job.LastOutcome = "Succeeded") Then
                            Dim ji As clsHistoryItem = GetLastHistoryItem(job.JobID)

                            UpdateStatus("••••••••••••••••••••••••••••••••••••••••••••••••••")
                            UpdateStatus("Output from [" & ji.JobName & "]")
                            UpdateStatus("Step: " & ji.StepName)
                            UpdateStatus("Message: " & ji.Message)

                            UpdateStatus("••••••••••••••••••••••••••••••••••••••••••••••••••")

                        End If

                        UpdateStatus("Job " & job.JobName & " completed.")
                    End If
                End If
            Next

            ' Another pass follows after ten seconds only while at least one job is still active.
            ' Otherwise the shutdown is logged and the loop ends.
            If bContinue Then
                Thread.Sleep(10000)
            Else
                UpdateStatus("Monitoring thread shutting down.")
            End If

        Loop

    End Sub

    ''' <summary>
    ''' Uses its own short-lived connection with "_GetHistory" appended to the application name, so
    ''' this query does not open a reader on cConnection from the monitor thread.
    ''' </summary>
    Private Function GetLastHistoryItem(ByVal JobID As Guid) As clsHistoryItem
        Dim ji As New clsHistoryItem

        Dim sSQL As String

        Dim CBuilder As New SqlConnectionStringBuilder

        ' Built like the connection in Main_Load, but with the server read from the settings
        ' rather than from sSQLServer.
        With CBuilder
            .ApplicationName = My.Application.Info.ProductName & "_GetHistory"
            .ConnectTimeout = 30
            .DataSource = My.Settings.JobServer
            .InitialCatalog = "msdb"
            .IntegratedSecurity = True
            .MultipleActiveResultSets = False
            .Pooling = False
            .WorkstationID = My.Computer.Name
        End With

        Dim sConnection As String = CBuilder.ConnectionString
        ' The Using blocks close and dispose both the connection and the command, including when
        ' an exception leaves early.
        Using cnHistory As New SqlConnection(sConnection)
            Using cmd As New SqlCommand
                cnHistory.Open()
                If cnHistory.State = ConnectionState.Open Then
                    cmd.Connection = cnHistory
                    sSQL = "EXEC dbo.cp_s_ZENNOLIN_get_job_outcome @JobID;"

                    cmd.CommandText = sSQL
                    cmd.Parameters.Add(New SqlParameter("@JobID", JobID))
                    Try
                        ' Any error is shown in a message box, and the item is returned with
                        ' whatever fields were read before the error.
                        Dim sdr As SqlDataReader = cmd.ExecuteReader()

                        With sdr
                            ' The procedure returns at most one row (TOP(1)). With no history the
                            ' fields stay Nothing, and MonitorProgress then logs its labels with
                            ' empty text.
                            While .Read

                                ji.JobID = .GetGuid(0)
                                ji.JobName = .GetString(1)
                                ji.StepName = .GetString(2)
                                ji.Message = .GetString(3)
                            End While

                            .Close()
                        End With

                    Catch ex As Exception
                        MsgBox(ex.ToString, vbCritical)

                    End Try
                End If

                cnHistory.Close()
            End Using

        End Using

        Return ji
    End Function

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click

        RefreshView()

    End Sub

    Private Delegate Sub RefreshViewDelegate()
    ''' <summary>
    ''' Always does its work on the UI thread. It forces a full reload and a rebind.
    ''' </summary>
    Private Sub RefreshView()
        If Me.InvokeRequired Then
            Me.Invoke(New RefreshViewDelegate(AddressOf RefreshView))

        Else
            ' Clearing DataSource makes UpdateAvailableJobsList take its binding branch and bind
            ' to the new list object that JobList.Reset creates. Without this, the grid would keep
            ' showing the old list.
            dgvAvailableJobs.DataSource = Nothing

            ' Reloads on the UI thread, so every status call of the refresh blocks the window
            ' until it finishes.
            GetListOfJobs()
            ResetMyBindings()

            UpdateStatus("Display refreshed.")

        End If


    End Sub

    ''' <summary>
    ''' End stops the process at once, which also ends the connection, waiter and monitor threads.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        End


    End Sub

    ''' <summary>
    ''' Works like btnStartJob_Click but runs the stop procedure. It does not change the job's
    ''' status number in JobList.
    ''' </summary>
    Private Sub btnStopJob_Click(sender As Object, e As EventArgs) Handles btnStopJob.Click
        If dgvAvailableJobs.SelectedRows.Count = 1 Then
            Dim sJobName As String = dgvAvailableJobs.SelectedRows(0).Cells(1).Value.ToString()

            Dim jid As Guid = CType(dgvAvailableJobs.SelectedRows(0).Cells(0).Value, Guid)

            If MsgBox("Stop the " & sJobName & " job?", vbQuestion Or vbYesNo) = vbYes Then

                If State > States.NotConnected Then

                    Using cmd As New SqlCommand("EXEC dbo.cp_e_ZENNOLIN_stop_job @JobID;", cConnection)
                        cmd.Parameters.Add(New SqlParameter("@JobID", jid))
                        cmd.CommandType = CommandType.Text

                        UpdateStatus("Stopping job: " & sJobName)

                        Try
                            cmd.ExecuteNonQuery()


                        Catch ex As SqlException
                            ' Error 22022 of class 16 also gets a warning box. Every SqlException
                            ' is logged, and unlike the start button, the monitor is still started
                            ' afterwards.
                            If ex.Class = 16 And ex.Number = 22022 Then
                                MsgBox(ex.Message, vbExclamation)
                            End If

                            UpdateStatus(ex.Message)

                        Catch ex As Exception
                            MsgBox(ex.ToString, vbCritical)
                            UpdateStatus(ex.ToString)

                        End Try

                        ' Blocks the UI thread for one second before the status is read again.
                        Thread.Sleep(1000)
                        GetJobStatus(jid)

                        ' The monitor only polls jobs whose status number is already active,
                        ' because this handler does not mark the stopped job.
                        If tMonitor Is Nothing OrElse Not tMonitor.IsAlive Then
                            tMonitor = New Thread(AddressOf MonitorProgress)
                            tMonitor.Start()
                        End If

                    End Using
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only admins see this button. After a confirmation that lists the objects that will be
    ''' dropped and created, it runs CreateSupportObjects.
    ''' </summary>
    Private Sub btnRebuildObjects_Click(sender As Object, e As EventArgs) Handles btnRebuildObjects.Click

        Dim sWarning As String = "This will DROP and CREATE the following objects in MSDB on " & sSQLServer & vbCrLf _
            & vbCrLf _
            & "dbo.sysjobs_ZENNOLIN_action_types" & vbCrLf _
            & "dbo.sysjobs_ZENNOLIN_filter" & vbCrLf _
            & "dbo.sysjobs_ZENNOLIN_log" & vbCrLf _
            & "dbo.cp_e_ZENNOLIN_start_job" & vbCrLf _
            & "dbo.cp_e_ZENNOLIN_stop_job" & vbCrLf _
            & "dbo.cp_s_ZENNOLIN_job_list" & vbCrLf _
            & "dbo.cp_s_ZENNOLIN_job_status" & vbCrLf _
            & "dbo.cp_s_ZENNOLIN_job_control_perms" & vbCrLf _
            & vbCrLf _
            & "Do you wish to continue?"

        ' The result is not used here. Success and failure show up through the messages that
        ' CreateSupportObjects and ExecuteNonQuery produce.
        If MsgBox(sWarning, vbCritical Or vbYesNo) = vbYes Then
            CreateSupportObjects()

        End If

    End Sub

    ''' <summary>
    ''' Runs the drop and create statements one at a time in a fixed order, each only after the
    ''' previous one succeeded. The first failure skips everything after it and returns False, with
    ''' the objects handled so far already dropped or created, because no transaction wraps the
    ''' chain.
    ''' </summary>
    Private Function CreateSupportObjects() As Boolean

        ' The log table is dropped first because its foreign key references the action types
        ' table, which cannot be dropped while it is still referenced.
        Dim sSQL As String = "IF OBJECT_ID('dbo.sysjobs_ZENNOLIN_log') IS NOT NULL " & vbCrLf _
                        & "DROP TABLE dbo.sysjobs_ZENNOLIN_log; "

        If ExecuteNonQuery(sSQL) Then

            sSQL = "IF OBJECT_ID('dbo.sysjobs_ZENNOLIN_action_types') IS NOT NULL " & vbCrLf _
                & "DROP TABLE dbo.sysjobs_ZENNOLIN_action_types;"

            If ExecuteNonQuery(sSQL) Then

                ' Creates the action types table with rows 1 (Started Job) and 2 (Stopped Job).
                ' These are the ActionTypeID values that the start and stop procedures write to
                ' the log.
                sSQL = "CREATE TABLE dbo.sysjobs_ZENNOLIN_action_types " & vbCrLf _
                    & "( " & vbCrLf _
                    & vbTab & "ActionTypeID INT NOT NULL " & vbCrLf _
                    & vbTab & vbTab & "CONSTRAINT PK_sysjobs_ZENNOLIN_action_types " & vbCrLf _
                    & vbTab & vbTab & "PRIMARY KEY " & vbCrLf _
                    & vbTab & vbTab & "CLUSTERED " & vbCrLf _
                    & vbTab & ", ActionDescription VARCHAR(100) NOT NULL " & vbCrLf _
                    & ") ON [PRIMARY]; " & vbCrLf _
                    & "INSERT INTO dbo.sysjobs_ZENNOLIN_action_types (ActionTypeID, ActionDescription) " & vbCrLf _
                    & "VALUES (1, 'Started Job'); " & vbCrLf _
                    & "INSERT INTO dbo.sysjobs_ZENNOLIN_action_types (ActionTypeID, ActionDescription) " & vbCrLf _
                    & "VALUES (2, 'Stopped Job');"

                If ExecuteNonQuery(sSQL) Then

                    ' Each log row gets its time, the original login and the current security name
                    ' from column defaults, so the procedures only insert job_id and ActionTypeID.
                    ' Rows for a job deleted from sysjobs are removed by the cascade.
                    sSQL = "CREATE TABLE dbo.sysjobs_ZENNOLIN_log " & vbCrLf _
                        & "( " & vbCrLf _
                        & vbTab & "sysjobs_ZENNOLIN_log_ID INT NOT NULL " & vbCrLf _
                        & vbTab & vbTab & "CONSTRAINT PK_sysjobs_ZENNOLIN_log " & vbCrLf _
                        & vbTab & vbTab & "PRIMARY KEY  " & vbCrLf _
                        & vbTab & vbTab & "CLUSTERED " & vbCrLf _
                        & vbTab & vbTab & "IDENTITY(1,1) " & vbCrLf _
                        & vbTab & ", job_id UNIQUEIDENTIFIER NOT NULL " & vbCrLf _
                        & vbTab & vbTab & "CONSTRAINT FK_sysjobs_ZENNOLIN_log__job_id " & vbCrLf _
                        & vbTab & vbTab & "FOREIGN KEY " & vbCrLf _
                        & vbTab & vbTab & "REFERENCES dbo.sysjobs(job_id) " & vbCrLf _
                        & vbTab & vbTab & "ON DELETE CASCADE " & vbCrLf _
                        & vbTab & ", JobActionDateTime DATETIME NOT NULL " & vbCrLf _
                        & vbTab & vbTab & "CONSTRAINT DF_sysjobs_ZENNOLIN_log_JobActionDateTime " & vbCrLf _
                        & vbTab & vbTab & "DEFAULT (GETDATE()) " & vbCrLf _
                        & vbTab & ", ActionBy SYSNAME NOT NULL " & vbCrLf _
                        & vbTab & vbTab & "CONSTRAINT DF_sysjobs_ZENNOLIN_log_StartedBy " & vbCrLf _
                        & vbTab & vbTab & "DEFAULT (ORIGINAL_LOGIN()) " & vbCrLf _
                        & vbTab & ", ActionAs SYSNAME NOT NULL " & vbCrLf _
                        & vbTab & vbTab & "CONSTRAINT DF_sysjobs_ZENNOLIN_log_StartedAs " & vbCrLf _
                        & vbTab & vbTab & "DEFAULT (SUSER_SNAME()) " & vbCrLf _
                        & vbTab & ", ActionTypeID INT NOT NULL " & vbCrLf _
                        & vbTab & vbTab & "CONSTRAINT FK_sysjobs_ZENNOLIN_log__ActionType " & vbCrLf _
                        & vbTab & vbTab & "FOREIGN KEY " & vbCrLf _
                        & vbTab & vbTab & "REFERENCES dbo.sysjobs_ZENNOLIN_action_types(ActionTypeID) " & vbCrLf _
                        & ") ON [PRIMARY]; "
                    If ExecuteNonQuery(sSQL) Then

                        ' The filter table is the list of allowed jobs. Only jobs whose ids appear
                        ' here are listed, reported, started or stopped by the procedures.
                        sSQL = "IF OBJECT_ID('dbo.sysjobs_ZENNOLIN_filter') IS NOT NULL " & vbCrLf _
                            & "DROP TABLE dbo.sysjobs_ZENNOLIN_filter; "

                        If ExecuteNonQuery(sSQL) Then
                            ' Rows cascade away when the job is deleted from sysjobs. The index on
                            ' job_id serves the lookups in the list, status, start and stop
                            ' procedures.
                            sSQL = "CREATE TABLE dbo.sysjobs_ZENNOLIN_filter " & vbCrLf _
                                & "( " & vbCrLf _
                                & vbTab & "job_id UNIQUEIDENTIFIER NOT NULL " & vbCrLf _
                                & vbTab & vbTab & "CONSTRAINT FK_sysjobs_ZENNOLIN_filter__job_id " & vbCrLf _
                                & vbTab & vbTab & "FOREIGN KEY " & vbCrLf _
                                & vbTab & vbTab & "REFERENCES dbo.sysjobs(job_id) " & vbCrLf _
                                & vbTab & vbTab & "ON DELETE CASCADE " & vbCrLf _
                                & ") ON [PRIMARY]; " & vbCrLf _
                                & "CREATE INDEX PK_sysjobs_ZENNOLIN_filter " & vbCrLf _
                                & "ON dbo.sysjobs_ZENNOLIN_filter(job_id); "

                            If ExecuteNonQuery(sSQL) Then

                                ' Each procedure is dropped in its own statement because CREATE
                                ' PROCEDURE must be the first statement in its batch.
                                sSQL = "IF OBJECT_ID('dbo.cp_s_ZENNOLIN_job_list') IS NOT NULL " & vbCrLf _
                                    & "DROP PROCEDURE dbo.cp_s_ZENNOLIN_job_list; "

                                If ExecuteNonQuery(sSQL) Then

                                    ' The job-list procedure returns the allowed jobs ordered by
                                    ' name, with the time of their most recent history row. A
                                    ' run_date of 0 or NULL becomes a NULL last run. EXECUTE AS
                                    ' OWNER lets callers who have only EXECUTE read sysjobs and
                                    ' sysjobhistory through it.
                                    sSQL = "/************************************************************ " & vbCrLf _
                                        & "Shows a list of jobs that are available for non-DBAs to run " & vbCrLf _
                                        & "using the dbo.cp_s_ZENNOLIN_start_job interface " & vbCrLf _
                                        & " " & vbCrLf _
                                        & "By:" & vbTab & vbTab & vbTab & "Jordan Blake " & vbCrLf _
                                        & "Date:" & vbTab & vbTab & "2016-04-25 " & vbCrLf _
                                        & " " & vbCrLf _
                                        & "Version:" & vbTab & "1.0" & vbTab & vbTab & "Initial Version " & vbCrLf _
                                        & "************************************************************/ " & vbCrLf _
                                        & "CREATE PROCEDURE dbo.cp_s_ZENNOLIN_job_list " & vbCrLf _
                                        & "WITH EXECUTE AS OWNER " & vbCrLf _
                                        & "AS " & vbCrLf _
                                        & "BEGIN " & vbCrLf _
                                        & vbTab & "SET NOCOUNT ON; " & vbCrLf _
                                        & vbTab & "SELECT JobID = sj.job_id " & vbCrLf _
                                        & vbTab & vbTab & ", JobName = sj.name " & vbCrLf _
                                        & vbTab & vbTab & ", JobDescription = sj.description " & vbCrLf _
                                        & vbTab & vbTab & ", IsEnabled = CASE WHEN sj.enabled = 1 THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END " & vbCrLf _
                                        & vbTab & vbTab & ", LastRunDate = (SELECT TOP(1) CASE WHEN COALESCE(sjh.run_date, 0) > 0 THEN msdb.dbo.agent_datetime(sjh.run_date, sjh.run_time) ELSE NULL END" & vbCrLf _
                                        & vbTab & vbTab & vbTab & "FROM msdb.dbo.sysjobhistory sjh " & vbCrLf _
                                        & vbTab & vbTab & vbTab & "WHERE sjh.job_id = sj.job_id " & vbCrLf _
                                        & vbTab & vbTab & vbTab & "ORDER BY sjh.run_date DESC, sjh.run_time DESC) " & vbCrLf _
                                        & vbTab & "FROM msdb.dbo.sysjobs sj " & vbCrLf _
                                        & vbTab & vbTab & "INNER JOIN msdb.dbo.sysjobs_ZENNOLIN_filter sjf ON sj.job_id = sjf.job_id " & vbCrLf _
                                        & vbTab & "ORDER BY sj.name; " & vbCrLf _
                                        & "END "

                                    If ExecuteNonQuery(sSQL) Then

                                        sSQL = "IF OBJECT_ID('dbo.cp_s_ZENNOLIN_job_status') IS NOT NULL " & vbCrLf _
                                            & "DROP PROCEDURE dbo.cp_s_ZENNOLIN_job_status; "

                                        If ExecuteNonQuery(sSQL) Then
                                            ' The status procedure reads the agent's live state
                                            ' for one allowed job and fills in last run data from
                                            ' sysjobservers. A job with no live state counts as 4
                                            ' (Idle), an idle multi-server job becomes 0, and a
                                            ' job with no sysjobservers row keeps outcome 5. The
                                            ' columns come out in the order GetJobStatus reads
                                            ' them. An id that is not in the filter table raises
                                            ' an error of severity 11.
                                            sSQL = "/************************************************************ " & vbCrLf _
                                                & "Gets the status of the specified Job " & vbCrLf _
                                                & " " & vbCrLf _
                                                & "By:" & vbTab & vbTab & vbTab & "Jordan Blake " & vbCrLf _
                                                & "Date:" & vbTab & vbTab & "2016-04-25 " & vbCrLf _
                                                & " " & vbCrLf _
                                                & "Version:" & vbTab & "1.0" & vbTab & vbTab & "Initial Version " & vbCrLf _
                                                & "************************************************************/ " & vbCrLf _
                                                & "CREATE PROCEDURE dbo.cp_s_ZENNOLIN_job_status " & vbCrLf _
                                                & "( " & vbCrLf _
                                                & vbTab & "@JobID UNIQUEIDENTIFIER " & vbCrLf _
                                                & ") " & vbCrLf _
                                                & "WITH EXECUTE AS OWNER " & vbCrLf _
                                                & "AS " & vbCrLf _
                                                & "BEGIN " & vbCrLf _
                                                & vbTab & "SET NOCOUNT ON; " & vbCrLf _
                                                & vbTab & "IF EXISTS (SELECT 1 FROM msdb.dbo.sysjobs_ZENNOLIN_filter sjf WHERE sjf.job_id = @JobID) " & vbCrLf _
                                                & vbTab & "BEGIN " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "DECLARE @can_see_all_running_jobs INT " & vbCrLf _
                                                & vbTab & "DECLARE @job_owner   sysname " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "DECLARE @job_execution_state TABLE  " & vbCrLf _
                                                & vbTab & "( " & vbCrLf _
                                                & vbTab & vbTab & "  job_id                  UNIQUEIDENTIFIER NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", date_started            INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", time_started            INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", execution_job_status    INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", execution_step_id       INT              NULL " & vbCrLf _
                                                & vbTab & vbTab & ", execution_step_name     sysname          COLLATE database_default NULL " & vbCrLf _
                                                & vbTab & vbTab & ", execution_retry_attempt INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_date           INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_time           INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_schedule_id    INT              NOT NULL " & vbCrLf _
                                                & vbTab & "); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "DECLARE @filtered_jobs TABLE  " & vbCrLf _
                                                & vbTab & "( " & vbCrLf _
                                                & vbTab & vbTab & "  job_id                   UNIQUEIDENTIFIER NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", date_created             DATETIME         NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", date_last_modified       DATETIME         NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_status INT              NULL " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_step   INT" & vbTab & vbTab & "        NULL " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_step_name sysname       COLLATE database_default NULL " & vbCrLf _
                                                & vbTab & vbTab & ", current_retry_attempt    INT              NULL " & vbCrLf _
                                                & vbTab & vbTab & ", last_run_date            INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", last_run_time            INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", last_run_outcome         INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_date            INT              NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_time            INT              NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_schedule_id     INT              NULL " & vbCrLf _
                                                & vbTab & vbTab & ", type                     INT              NOT NULL " & vbCrLf _
                                                & vbTab & "); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "DECLARE @xp_results TABLE  " & vbCrLf _
                                                & vbTab & "( " & vbCrLf _
                                                & vbTab & vbTab & "  job_id                UNIQUEIDENTIFIER NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", last_run_date         INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", last_run_time         INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_date         INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_time         INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", next_run_schedule_id  INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", requested_to_run      INT              NOT NULL -- BOOL " & vbCrLf _
                                                & vbTab & vbTab & ", request_source        INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", request_source_id     sysname          COLLATE database_default NULL " & vbCrLf _
                                                & vbTab & vbTab & ", running               INT              NOT NULL -- BOOL " & vbCrLf _
                                                & vbTab & vbTab & ", current_step          INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", current_retry_attempt INT              NOT NULL " & vbCrLf _
                                                & vbTab & vbTab & ", job_state             INT              NOT NULL " & vbCrLf _
                                                & vbTab & "); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "SET @can_see_all_running_jobs = 1; " & vbCrLf _
                                                & vbTab & "SELECT @job_owner = SUSER_SNAME() " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "INSERT INTO @xp_results " & vbCrLf _
                                                & vbTab & "EXECUTE master.dbo.xp_sqlagent_enum_jobs @can_see_all_running_jobs, @job_owner, @JobID; " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "INSERT INTO @job_execution_state " & vbCrLf _
                                                & vbTab & "SELECT xpr.job_id " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.last_run_date " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.last_run_time " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.job_state " & vbCrLf _
                                                & vbTab & vbTab & ", sjs.step_id " & vbCrLf _
                                                & vbTab & vbTab & ", sjs.step_name " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.current_retry_attempt " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.next_run_date " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.next_run_time " & vbCrLf _
                                                & vbTab & vbTab & ", xpr.next_run_schedule_id " & vbCrLf _
                                                & vbTab & "FROM @xp_results xpr " & vbCrLf _
                                                & vbTab & vbTab & "LEFT OUTER JOIN msdb.dbo.sysjobsteps sjs ON ((xpr.job_id = sjs.job_id) AND (xpr.current_step = sjs.step_id)), " & vbCrLf _
                                                & vbTab & "msdb.dbo.sysjobs_view sjv " & vbCrLf _
                                                & vbTab & "WHERE (sjv.job_id = xpr.job_id); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "INSERT INTO @filtered_jobs " & vbCrLf _
                                                & vbTab & "SELECT sjv.job_id " & vbCrLf _
                                                & vbTab & vbTab & ", sjv.date_created " & vbCrLf _
                                                & vbTab & vbTab & ", sjv.date_modified " & vbCrLf _
                                                & vbTab & vbTab & ", ISNULL(jes.execution_job_status, 4) -- Will be NULL if the job is non-local or is not in @job_execution_state (NOTE: 4 = STATE_IDLE) " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_step = jes.execution_step_id " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_step_name = jes.execution_step_name " & vbCrLf _
                                                & vbTab & vbTab & ", jes.execution_retry_attempt         -- Will be NULL if the job is non-local or is not in @job_execution_state " & vbCrLf _
                                                & vbTab & vbTab & ", 0  -- last_run_date placeholder    (we'll fix it up in step 3.3) " & vbCrLf _
                                                & vbTab & vbTab & ", 0  -- last_run_time placeholder    (we'll fix it up in step 3.3) " & vbCrLf _
                                                & vbTab & vbTab & ", 5  -- last_run_outcome placeholder (we'll fix it up in step 3.3 - NOTE: We use 5 just in case there are no jobservers for the job) " & vbCrLf _
                                                & vbTab & vbTab & ", jes.next_run_date                   -- Will be NULL if the job is non-local or is not in @job_execution_state " & vbCrLf _
                                                & vbTab & vbTab & ", jes.next_run_time                   -- Will be NULL if the job is non-local or is not in @job_execution_state " & vbCrLf _
                                                & vbTab & vbTab & ", jes.next_run_schedule_id            -- Will be NULL if the job is non-local or is not in @job_execution_state " & vbCrLf _
                                                & vbTab & vbTab & ", 0   -- type placeholder             (we'll fix it up in step 3.4) " & vbCrLf _
                                                & vbTab & "FROM msdb.dbo.sysjobs_view sjv " & vbCrLf _
                                                & vbTab & vbTab & "LEFT OUTER JOIN @job_execution_state jes ON (sjv.job_id = jes.job_id) " & vbCrLf _
                                                & vbTab & "WHERE sjv.job_id = @JobID; " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "UPDATE @filtered_jobs " & vbCrLf _
                                                & vbTab & "SET current_execution_status = NULL " & vbCrLf _
                                                & vbTab & "WHERE (current_execution_status = 4) " & vbCrLf _
                                                & vbTab & vbTab & "AND (job_id IN ( " & vbCrLf _
                                                & vbTab & vbTab & vbTab & "SELECT job_id " & vbCrLf _
                                                & vbTab & vbTab & vbTab & "FROM msdb.dbo.sysjobservers " & vbCrLf _
                                                & vbTab & vbTab & vbTab & "WHERE (server_id <> 0)) " & vbCrLf _
                                                & vbTab & vbTab & vbTab & "); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "UPDATE @filtered_jobs " & vbCrLf _
                                                & vbTab & "SET last_run_date = sjs.last_run_date, " & vbCrLf _
                                                & vbTab & vbTab & "last_run_time = sjs.last_run_time, " & vbCrLf _
                                                & vbTab & vbTab & "last_run_outcome = sjs.last_run_outcome " & vbCrLf _
                                                & vbTab & "FROM @filtered_jobs         fj, " & vbCrLf _
                                                & vbTab & vbTab & "msdb.dbo.sysjobservers sjs " & vbCrLf _
                                                & vbTab & "WHERE (fj.job_id = sjs.job_id); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "UPDATE @filtered_jobs " & vbCrLf _
                                                & vbTab & "SET type = 1 -- LOCAL " & vbCrLf _
                                                & vbTab & "FROM @filtered_jobs fj, " & vbCrLf _
                                                & vbTab & vbTab & "msdb.dbo.sysjobservers sjs " & vbCrLf _
                                                & vbTab & "WHERE (fj.job_id = sjs.job_id) " & vbCrLf _
                                                & vbTab & vbTab & "AND (server_id = 0); " & vbCrLf _
                                                & vbTab & "UPDATE @filtered_jobs " & vbCrLf _
                                                & vbTab & "SET type = 2 -- MULTI-SERVER " & vbCrLf _
                                                & vbTab & "FROM @filtered_jobs fj, " & vbCrLf _
                                                & vbTab & vbTab & "msdb.dbo.sysjobservers sjs " & vbCrLf _
                                                & vbTab & "WHERE (fj.job_id = sjs.job_id) " & vbCrLf _
                                                & vbTab & vbTab & "AND (server_id <> 0); " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "SELECT JobID = sjv.job_id " & vbCrLf _
                                                & vbTab & vbTab & ", JobName = sjv.name " & vbCrLf _
                                                & vbTab & vbTab & ", JobEnabled = sjv.enabled " & vbCrLf _
                                                & vbTab & vbTab & ", JobDescription = sjv.description " & vbCrLf _
                                                & vbTab & vbTab & ", StartStepID = sjv.start_step_id " & vbCrLf _
                                                & vbTab & vbTab & ", last_run_date_time = CASE WHEN fj.last_run_date > 0 THEN msdb.dbo.agent_datetime(fj.last_run_date, fj.last_run_time) ELSE NULL END " & vbCrLf _
                                                & vbTab & vbTab & ", fj.last_run_outcome " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_status = COALESCE(fj.current_execution_status, 0) " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_step = COALESCE(fj.current_execution_step, 0) " & vbCrLf _
                                                & vbTab & vbTab & ", current_execution_step_name = fj.current_execution_step_name " & vbCrLf _
                                                & vbTab & vbTab & ", current_retry_attempt = COALESCE(fj.current_retry_attempt, 0) " & vbCrLf _
                                                & vbTab & "FROM @filtered_jobs fj " & vbCrLf _
                                                & vbTab & "LEFT OUTER JOIN msdb.dbo.sysjobs_view sjv ON (fj.job_id = sjv.job_id) " & vbCrLf _
                                                & vbTab & "ORDER BY sjv.job_id; " & vbCrLf _
                                                & " " & vbCrLf _
                                                & vbTab & "END " & vbCrLf _
                                                & vbTab & "ELSE " & vbCrLf _
                                                & vbTab & "BEGIN " & vbCrLf _
                                                & vbTab & vbTab & "DECLARE @msg NVARCHAR(1000); " & vbCrLf _
                                                & vbTab & vbTab & "SET @msg = CONVERT(NVARCHAR(100), @JobID) + ' is not a valid job identifier.'; " & vbCrLf _
                                                & vbTab & vbTab & "RAISERROR (@msg, 11, 1); " & vbCrLf _
                                                & vbTab & "END " & vbCrLf _
                                                & "END "

                                            If ExecuteNonQuery(sSQL) Then

                                                ' Dropped separately for the same batch rule before
                                                ' the start procedure is created.
                                                sSQL = "IF OBJECT_ID('dbo.cp_e_ZENNOLIN_start_job') IS NOT NULL " & vbCrLf _
                                                    & "DROP PROCEDURE dbo.cp_e_ZENNOLIN_start_job; "

                                                If ExecuteNonQuery(sSQL) Then

                                                    ' The start procedure checks that the id is in the
                                                    ' filter table and still exists in sysjobs, logs
                                                    ' action 1 and then calls sp_start_job. Otherwise it
                                                    ' raises an error of severity 11 saying the id is
                                                    ' not valid.
                                                    sSQL = "/************************************************************ " & vbCrLf _
                                                        & "Starts the specified Job " & vbCrLf _
                                                        & " " & vbCrLf _
                                                        & "By:" & vbTab & vbTab & vbTab & "Jordan Blake " & vbCrLf _
                                                        & "Date:" & vbTab & vbTab & "2016-04-25 " & vbCrLf _
                                                        & " " & vbCrLf _
                                                        & "Version:" & vbTab & "1.0" & vbTab & vbTab & "Initial Version " & vbCrLf _
                                                        & "************************************************************/ " & vbCrLf _
                                                        & "CREATE PROCEDURE dbo.cp_e_ZENNOLIN_start_job " & vbCrLf _
                                                        & "( " & vbCrLf _
                                                        & vbTab & "@JobID UNIQUEIDENTIFIER " & vbCrLf _
                                                        & ") " & vbCrLf _
                                                        & "WITH EXECUTE AS OWNER " & vbCrLf _
                                                        & "AS " & vbCrLf _
                                                        & "BEGIN " & vbCrLf _
                                                        & vbTab & "SET NOCOUNT ON; " & vbCrLf _
                                                        & vbTab & "DECLARE @msg NVARCHAR(1000); " & vbCrLf _
                                                        & vbTab & "IF EXISTS ( " & vbCrLf _
                                                        & vbTab & vbTab & "SELECT 1 " & vbCrLf _
                                                        & vbTab & vbTab & "FROM dbo.sysjobs_ZENNOLIN_filter sjmf " & vbCrLf _
                                                        & vbTab & vbTab & vbTab & "INNER JOIN dbo.sysjobs sj ON sjmf.job_id = sj.job_id " & vbCrLf _
                                                        & vbTab & vbTab & "WHERE sjmf.job_id = @JobID " & vbCrLf _
                                                        & vbTab & vbTab & ") " & vbCrLf _
                                                        & vbTab & "BEGIN " & vbCrLf _
                                                        & vbTab & vbTab & "INSERT INTO dbo.sysjobs_ZENNOLIN_log (job_id, ActionTypeID) " & vbCrLf _
                                                        & vbTab & vbTab & "VALUES (@JobID, 1); --1 is ""Started Job"" " & vbCrLf _
                                                        & vbTab & vbTab & "EXEC dbo.sp_start_job @job_id = @JobID; " & vbCrLf _
                                                        & vbTab & "END " & vbCrLf _
                                                        & vbTab & "ELSE " & vbCrLf _
                                                        & vbTab & "BEGIN " & vbCrLf _
                                                        & vbTab & vbTab & "SET @msg = CONVERT(NVARCHAR(100), @JobID) + ' is not a valid job identifier.'; " & vbCrLf _
                                                        & vbTab & vbTab & "RAISERROR (@msg, 11, 1); " & vbCrLf _
                                                        & vbTab & "END " & vbCrLf _
                                                        & "END "

                                                    If ExecuteNonQuery(sSQL) Then
                                                        ' Dropped separately for the same batch rule before
                                                        ' the stop procedure is created.
                                                        sSQL = "IF OBJECT_ID('dbo.cp_e_ZENNOLIN_stop_job') IS NOT NULL " & vbCrLf _
                                                        & "DROP PROCEDURE dbo.cp_e_ZENNOLIN_stop_job; "

                                                        If ExecuteNonQuery(sSQL) Then

                                                            ' Mirrors the start procedure but logs action 2 and
                                                            ' calls sp_stop_job.
                                                            sSQL = "/************************************************************ " & vbCrLf _
                                                                & "Stops the specified Job " & vbCrLf _
                                                                & " " & vbCrLf _
                                                                & "By:" & vbTab & vbTab & vbTab & "Jordan Blake " & vbCrLf _
                                                                & "Date:" & vbTab & vbTab & "2016-04-25 " & vbCrLf _
                                                                & " " & vbCrLf _
                                                                & "Version:" & vbTab & "1.0" & vbTab & vbTab & "Initial Version " & vbCrLf _
                                                                & "************************************************************/ " & vbCrLf _
                                                                & "CREATE PROCEDURE dbo.cp_e_ZENNOLIN_stop_job " & vbCrLf _
                                                                & "( " & vbCrLf _
                                                                & vbTab & "@JobID UNIQUEIDENTIFIER " & vbCrLf _
                                                                & ") " & vbCrLf _
                                                                & "WITH EXECUTE AS OWNER " & vbCrLf _
                                                                & "AS " & vbCrLf _
                                                                & "BEGIN " & vbCrLf _
                                                                & vbTab & "SET NOCOUNT ON; " & vbCrLf _
                                                                & vbTab & "DECLARE @msg NVARCHAR(1000); " & vbCrLf _
                                                                & vbTab & "IF EXISTS ( " & vbCrLf _
                                                                & vbTab & vbTab & "SELECT 1 " & vbCrLf _
                                                                & vbTab & vbTab & "FROM dbo.sysjobs_ZENNOLIN_filter sjmf " & vbCrLf _
                                                                & vbTab & vbTab & vbTab & "INNER JOIN dbo.sysjobs sj ON sjmf.job_id = sj.job_id " & vbCrLf _
                                                                & vbTab & vbTab & "WHERE sjmf.job_id = @JobID " & vbCrLf _
                                                                & vbTab & vbTab & ") " & vbCrLf _
                                                                & vbTab & "BEGIN " & vbCrLf _
                                                                & vbTab & vbTab & "INSERT INTO dbo.sysjobs_ZENNOLIN_log (job_id, ActionTypeID) " & vbCrLf _
                                                                & vbTab & vbTab & "VALUES (@JobID, 2); --1 is ""Started Job"" " & vbCrLf _
                                                                & vbTab & vbTab & "EXEC dbo.sp_stop_job @job_id = @JobID; " & vbCrLf _
                                                                & vbTab & "END " & vbCrLf _
                                                                & vbTab & "ELSE " & vbCrLf _
                                                                & vbTab & "BEGIN " & vbCrLf _
                                                                & vbTab & vbTab & "SET @msg = CONVERT(NVARCHAR(100), @JobID) + ' is not a valid job identifier.'; " & vbCrLf _
                                                                & vbTab & vbTab & "RAISERROR (@msg, 11, 1); " & vbCrLf _
                                                                & vbTab & "END " & vbCrLf _
                                                                & "END "

                                                            If ExecuteNonQuery(sSQL) Then
                                                                ' Dropped separately for the same batch rule before
                                                                ' the permissions procedure is created.
                                                                sSQL = "IF OBJECT_ID('dbo.cp_s_ZENNOLIN_job_control_perms') IS NOT NULL " & vbCrLf _
                                                                & "DROP PROCEDURE dbo.cp_s_ZENNOLIN_job_control_perms; "

                                                                If ExecuteNonQuery(sSQL) Then

                                                                    ' Returns the same five rows as the query in
                                                                    ' ValidateMSDB. The permission row is taken under
                                                                    ' EXECUTE AS CALLER and then reverted, so it reports
                                                                    ' the caller's CONTROL rights rather than those of
                                                                    ' the procedure's owner.
                                                                    sSQL = "/************************************************************ " & vbCrLf _
                                                                        & "Confirms the objects exist and then determines the callers' " & vbCrLf _
                                                                        & "security level for the ZENNOLIN SQL Agent Job Control system. " & vbCrLf _
                                                                        & " " & vbCrLf _
                                                                        & "By:" & vbTab & vbTab & vbTab & "Jordan Blake " & vbCrLf _
                                                                        & "Date:" & vbTab & vbTab & "2016-04-27 " & vbCrLf _
                                                                        & " " & vbCrLf _
                                                                        & "Version:" & vbTab & "1.0" & vbTab & vbTab & "Initial Version " & vbCrLf _
                                                                        & "************************************************************/ " & vbCrLf _
                                                                        & "CREATE PROCEDURE dbo.cp_s_ZENNOLIN_job_control_perms " & vbCrLf _
                                                                        & "WITH EXECUTE AS OWNER " & vbCrLf _
                                                                        & "AS " & vbCrLf _
                                                                        & "BEGIN " & vbCrLf _
                                                                        & vbTab & "DECLARE @OutputList TABLE " & vbCrLf _
                                                                        & vbTab & "( " & vbCrLf _
                                                                        & vbTab & vbTab & "ObjectName SYSNAME NOT NULL " & vbCrLf _
                                                                        & vbTab & vbTab & ", ObjectVal INT NOT NULL " & vbCrLf _
                                                                        & vbTab & "); " & vbCrLf _
                                                                        & vbTab & "INSERT INTO @OutputList (ObjectName, ObjectVal) " & vbCrLf _
                                                                        & vbTab & "SELECT ObjectName = 'dbo.cp_s_ZENNOLIN_job_list', ObjectID = COALESCE(OBJECT_ID('dbo.cp_s_ZENNOLIN_job_list'), 0) " & vbCrLf _
                                                                        & vbTab & "UNION ALL " & vbCrLf _
                                                                        & vbTab & "SELECT 'dbo.cp_s_ZENNOLIN_job_status', COALESCE(OBJECT_ID('dbo.cp_s_ZENNOLIN_job_status'), 0) " & vbCrLf _
                                                                        & vbTab & "UNION ALL " & vbCrLf _
                                                                        & vbTab & "SELECT 'dbo.cp_e_ZENNOLIN_stop_job', COALESCE(OBJECT_ID('dbo.cp_e_ZENNOLIN_stop_job'), 0) " & vbCrLf _
                                                                        & vbTab & "UNION ALL " & vbCrLf _
                                                                        & vbTab & "SELECT 'dbo.cp_e_ZENNOLIN_start_job', COALESCE(OBJECT_ID('dbo.cp_e_ZENNOLIN_start_job'), 0) " & vbCrLf _
                                                                        & vbTab & " " & vbCrLf _
                                                                        & vbTab & "EXECUTE AS CALLER; " & vbCrLf _
                                                                        & vbTab & "INSERT INTO @OutputList (ObjectName, ObjectVal) " & vbCrLf _
                                                                        & vbTab & "SELECT 'ControlPermissions', (SELECT COUNT(1) FROM sys.fn_my_permissions('dbo.sysjobs', 'OBJECT') p WHERE p.permission_name = 'CONTROL'); " & vbCrLf _
                                                                        & vbTab & "REVERT; " & vbCrLf _
                                                                        & " " & vbCrLf _
                                                                        & vbTab & "SELECT * " & vbCrLf _
                                                                        & vbTab & "FROM @OutputList; " & vbCrLf _
                                                                        & "END"

                                                                    If ExecuteNonQuery(sSQL) Then
                                                                        ' Dropped separately for the same batch rule before
                                                                        ' the job outcome procedure is created.
                                                                        sSQL = "IF OBJECT_ID('dbo.cp_s_ZENNOLIN_get_job_outcome') IS NOT NULL" & vbCrLf _
                                                                        & "DROP PROCEDURE dbo.cp_s_ZENNOLIN_get_job_outcome;"

                                                                        If ExecuteNonQuery(sSQL) Then
                                                                            ' Returns the single newest history row for a job,
                                                                            ' ordered by its run time and then by the highest
                                                                            ' step_id among rows with the same time.
                                                                            ' GetLastHistoryItem reads its four columns by
                                                                            ' position.
                                                                            sSQL = "/************************************************************ " & vbCrLf _
                                                                                & "Gets the most recent history item for the specified job " & vbCrLf _
                                                                                & " " & vbCrLf _
                                                                                & " " & vbCrLf _
                                                                                & "By:" & vbTab & vbTab & vbTab & "Jordan Blake " & vbCrLf _
                                                                                & "Date:" & vbTab & vbTab & "2016-04-27 " & vbCrLf _
                                                                                & " " & vbCrLf _
                                                                                & "Version:" & vbTab & "1.0" & vbTab & vbTab & "Initial Version " & vbCrLf _
                                                                                & "************************************************************/ " & vbCrLf _
                                                                                & "CREATE PROCEDURE dbo.cp_s_ZENNOLIN_get_job_outcome " & vbCrLf _
                                                                                & "( " & vbCrLf _
                                                                                & vbTab & "@JobID UNIQUEIDENTIFIER " & vbCrLf _
                                                                                & ") " & vbCrLf _
                                                                                & "WITH EXECUTE AS OWNER " & vbCrLf _
                                                                                & "AS " & vbCrLf _
                                                                                & "BEGIN " & vbCrLf _
                                                                                & "SELECT TOP(1) sj.job_id " & vbCrLf _
                                                                                & "     , [Job Name] = sj.name " & vbCrLf _
                                                                                & "     , [Step Name] = sjh.step_name  " & vbCrLf _
                                                                                & vbTab & "  , sjh.message " & vbCrLf _
                                                                                & "FROM msdb.dbo.sysjobs sj  " & vbCrLf _
                                                                                & vbTab & "  INNER JOIN msdb.dbo.sysjobhistory sjh ON sj.job_id = sjh.job_id " & vbCrLf _
                                                                                & "WHERE sj.job_id = @JobID " & vbCrLf _
                                                                                & "ORDER BY msdb.dbo.agent_datetime(sjh.run_date, sjh.run_time) DESC " & vbCrLf _
                                                                                & vbTab & ", sjh.step_id DESC; " & vbCrLf _
                                                                                & "END"

                                                                            If ExecuteNonQuery(sSQL) Then
                                                                                ' Only CREATE ROLE depends on the role being
                                                                                ' missing. The grants run every time, and granting
                                                                                ' again is allowed, so rebuilding the objects
                                                                                ' restores EXECUTE on every recreated procedure.
                                                                                sSQL = "IF NOT EXISTS (" & vbCrLf _
                                                                                & "   SELECT 1 " & vbCrLf _
                                                                                & "   FROM sys.database_principals dp " & vbCrLf _
                                                                                & "   WHERE dp.name = 'agent_job_control_ZENNOLIN'" & vbCrLf _
                                                                                & "   ) " & vbCrLf _
                                                                                & "CREATE ROLE agent_job_control_ZENNOLIN AUTHORIZATION [dbo]; " & vbCrLf _
                                                                                & "GRANT EXECUTE ON dbo.cp_s_ZENNOLIN_job_list TO agent_job_control_ZENNOLIN; " & vbCrLf _
                                                                                & "GRANT EXECUTE ON dbo.cp_s_ZENNOLIN_job_status TO agent_job_control_ZENNOLIN; " & vbCrLf _
                                                                                & "GRANT EXECUTE ON dbo.cp_e_ZENNOLIN_start_job TO agent_job_control_ZENNOLIN; " & vbCrLf _
                                                                                & "GRANT EXECUTE ON dbo.cp_e_ZENNOLIN_stop_job TO agent_job_control_ZENNOLIN; " & vbCrLf _
                                                                                & "GRANT EXECUTE ON dbo.cp_s_ZENNOLIN_job_control_perms TO agent_job_control_ZENNOLIN;" & vbCrLf _
                                                                                & "GRANT EXECUTE ON dbo.cp_s_ZENNOLIN_get_job_outcome TO agent_job_control_ZENNOLIN;"

                                                                                ' Reached only after every earlier step succeeded.
                                                                                ' Logins still have to be added to the role by hand
                                                                                ' before non-admin users can use the procedures.
                                                                                If ExecuteNonQuery(sSQL) Then
                                                                                    UpdateStatus("Required objects have been created in MSDB.")
                                                                                    UpdateStatus("Add logins to the agent_job_control_ZENNOLIN role in MSDB on " & sSQLServer & " to enable them to control jobs.")
                                                                                    MsgBox("In order to complete setup, you'll need to add the required logins to the agent_job_control_ZENNOLIN database role in MSDB on " & sSQLServer)
                                                                                    Return True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Reached when any step in the chain failed. The failing statement's error has already
        ' been shown by ExecuteNonQuery.
        Return False

    End Function

    ''' <summary>
    ''' Each signature matches the method it targets, so Invoke can pass the arguments as an object
    ''' array in that order.
    ''' </summary>
    Private Delegate Sub EnableServerNameDelegate(ByVal Enable As Boolean)
    Private Delegate Sub EnableRebuildObjectsButtonDelegate(ByVal Enable As Boolean)
    Private Delegate Sub EnableManageUsersDelegate(ByVal Enable As Boolean)
    Private Delegate Sub EnableManageJobsDelegate(ByVal Enable As Boolean)
    Private Delegate Sub EnableManageServerDelegate(ByVal Enable As Boolean)


    ''' <summary>
    ''' Used by the state methods that take no arguments, so Connect and other threads can have the
    ''' UI thread set State.
    ''' </summary>
    Private Delegate Sub ConnectedDelegate()
    Private Delegate Sub DisconnectedDelegate()
    Private Delegate Sub FailedDelegate()
    Private Delegate Sub UpdateStatusDelegate(ByVal StatusText As String, ByVal Log As Boolean)

    ''' <summary>
    ''' The values run from 0 to 5 in declaration order, and code compares them with &gt; and &lt;.
    ''' "&gt; NotConnected" covers every later state, including FailedConnection, and "&gt;
    ''' Connecting" ends the wait loop. Inserting a value in the middle changes those comparisons.
    ''' </summary>
    Private Enum States
        NotConnected
        Connecting
        Connected
        Ready
        HasListOfJobs
        FailedConnection
    End Enum

    ''' <summary>
    ''' The dialog is created on first use and the same instance is shown again on later clicks.
    ''' </summary>
    Private Sub btnManageUsers_Click(sender As Object, e As EventArgs) Handles btnManageUsers.Click

        If mu Is Nothing Then
            mu = New ManageUsers

        End If

        mu.ShowDialog()

    End Sub

    ''' <summary>
    ''' The connection string is built only in Main_Load, so a new server takes effect by starting a
    ''' fresh copy of the executable and ending this one. The executable is named by its full path
    ''' in the application folder, so the restart does not depend on the current directory.
    ''' </summary>
    Private Sub btnServerSave_Click(sender As Object, e As EventArgs) Handles btnServerSave.Click

        sSQLServer = txtServerName.Text
        My.Settings.JobServer = txtServerName.Text
        ' Saving before the restart lets the new process read the new server from the settings.
        My.Settings.Save()
        Dim sRestart As String = IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe")
        ' Shell returns without waiting for the new process, and End then closes this one.
        Shell(sRestart, AppWinStyle.NormalFocus, False)
        End


    End Sub

    ''' <summary>
    ''' The dialog is created once and reused. After it closes, the job list is reloaded from msdb.
    ''' </summary>
    Private Sub btnManageJobs_Click(sender As Object, e As EventArgs) Handles btnManageJobs.Click
        If mj Is Nothing Then
            mj = New ManageJobs

        End If

        mj.ShowDialog()

        ' Runs the full reload described at RefreshView, which takes in any change to the filter
        ' table made while the dialog was open.
        RefreshView()

    End Sub

    ''' <summary>
    ''' Shows the server name box, label and save button to any user, whether or not they are an
    ''' admin.
    ''' </summary>
    Private Sub lblStatus_DoubleClick(sender As Object, e As EventArgs) Handles lblStatus.DoubleClick
        EnableServerName(True)
    End Sub

    ''' <summary>
    ''' Keeps the column widths in step with the grid's width. Before the grid is bound,
    ''' SetColumnWidths does nothing.
    ''' </summary>
    Private Sub Main_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        SetColumnWidths()
    End Sub
End Class
