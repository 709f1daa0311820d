' A form that splits the SQL Server Agent jobs in msdb on the job server from
' My.Settings.JobServer into two list boxes. lstMSDB shows jobs with no row in the filter table,
' and lstJC shows jobs that have one. Add inserts the selected left-hand job's id into that table,
' Remove deletes it, and each button then calls LoadData so the job moves to the other list. The
' form starts loading on a background thread at Load, but LoadData marshals itself back to the UI
' thread, so the queries themselves run there. Every database call builds its own connection,
' opens it and disposes of it.
Imports System.Data.SqlClient
Imports System.Threading
Public Class ManageJobs
    ''' <summary>
    ''' Has the same signature as LoadData, so LoadData can hand itself to Control.Invoke.
    ''' </summary>
    Private Delegate Sub LoadDataDelegate()

    ''' <summary>
    ''' Started once in ManageJobs_Load; its only work is the LoadData call, which immediately
    ''' re-enters on the UI thread, and the thread ends when that Invoke returns.
    ''' </summary>
    Private tLoader As Thread
    ''' <summary>
    ''' Holds the left list's jobs, those without a filter row. Each load assigns a new List to Jobs
    ''' rather than changing the old one.
    ''' </summary>
    Private MSDBJobList As New clsJobList
    Private JCJobList As New clsJobList

    ''' <summary>
    ''' Wraps a single List; Jobs stays Nothing until the first query returns.
    ''' </summary>
    Private Class clsJobList
        Public Property Jobs As List(Of clsJob)
    End Class
    ''' <summary>
    ''' One job row from sysjobs. The list boxes bind to these properties by the strings "Name" and
    ''' "JobID", so renaming a property means changing those strings in LoadData as well.
    ''' </summary>
    Private Class clsJob
        Public Property JobID As Guid
        Public Property Name As String

        Public Sub New()

        End Sub

        Public Sub New(JobID As Guid, Name As String)
            Me.JobID = JobID
            Me.Name = Name
        End Sub
    End Class

    ''' <summary>
    ''' Only closes the form; the add and remove actions have already committed their changes.
    ''' </summary>
    Private Sub btnDone_Click(sender As System.Object, e As System.EventArgs) Handles btnDone.Click
        Me.Close()
    End Sub

    Private Sub ManageJobs_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.tLoader = New Thread(AddressOf Me.LoadData)
        Me.tLoader.Start()
    End Sub

    Private Sub LoadData()
        ' Coming from tLoader, InvokeRequired is True and the call repeats on the UI thread. The
        ' button handlers already run on that thread, so they go straight to the Else branch.
        If Me.InvokeRequired = True Then
            Me.Invoke(New LoadDataDelegate(AddressOf Me.LoadData))
        Else
            Me.lstMSDB.DataSource = Nothing
            Me.lstJC.DataSource = Nothing

            ' A failed query is shown here, on the UI thread; uncaught, Invoke would rethrow it on
            ' tLoader and end the program. The lists are then left empty.
            Try
                ' The two queries run one after the other. If the second one throws, MSDBJobList
                ' already holds fresh data, but because of Exit Sub neither list is rebound.
                Me.MSDBJobList.Jobs = Me.GetListOfMSDBJobs()
                Me.JCJobList.Jobs = Me.GetListOfJCJobs()
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.Critical)
                Exit Sub
            End Try

            ' With ValueMember set to "JobID", SelectedValue returns the job's Guid, which
            ' btnAdd_Click and btnRemove_Click send as @JobID.
            Me.lstMSDB.DataSource = Me.MSDBJobList.Jobs
            Me.lstMSDB.DisplayMember = "Name"
            Me.lstMSDB.ValueMember = "JobID"
            Me.lstJC.DataSource = Me.JCJobList.Jobs
            Me.lstJC.DisplayMember = "Name"
            Me.lstJC.ValueMember = "JobID"

        End If
    End Sub

    'this points to the msdb.dbo.sysjobs
    Private Function GetListOfMSDBJobs() As List(Of clsJob)
        ' Returns the jobs that have no filter row, sorted by name, or an empty list when there
        ' are none or the connection did not reach the Open state. Query errors propagate to the
        ' Catch in LoadData.
        Dim jobList As New List(Of clsJob)
        Dim CmdText As String
        Dim myConnStringBuilder As SqlConnectionStringBuilder
        Dim myConnection As SqlConnection
        Dim myConnString As String
        Dim myCommand As SqlCommand
        Dim myReader As SqlDataReader


        ' Uses Windows authentication against msdb. With Pooling off, every call opens a new
        ' physical connection, and ConnectTimeout allows 30 seconds for it.
        myConnStringBuilder = New SqlConnectionStringBuilder
        With myConnStringBuilder
            .ApplicationName = My.Application.Info.ProductName & "_GetJobs"
            .ConnectTimeout = 30
            .DataSource = My.Settings.JobServer
            .InitialCatalog = "msdb"
            .IntegratedSecurity = True
            .MultipleActiveResultSets = False
            .Pooling = False
            .WorkstationID = My.Computer.Name
        End With
        myConnString = myConnStringBuilder.ConnectionString


        myConnection = New SqlConnection(myConnString)
        Try

            myCommand = New SqlCommand
            Try
                myConnection.Open()
                If myConnection.State = ConnectionState.Open Then
                    myCommand.Connection = myConnection
                    ' NOT EXISTS is the complement of the INNER JOIN in GetListOfJCJobs. A job
                    ' therefore lands in the left list or the right list, never both.
                    CmdText = "SELECT sj.job_id " & vbNewLine &
                        vbTab & ", sj.name " & vbNewLine &
                        "FROM dbo.sysjobs sj " & vbNewLine &
                        "WHERE NOT EXISTS ( " & vbNewLine &
                        vbTab & "SELECT 1 " & vbNewLine &
                        vbTab & "FROM dbo.sysjobs_ZENNOLIN_filter mf " & vbNewLine &
                        vbTab & "WHERE mf.job_id = sj.job_id " & vbNewLine &
                        vbTab & ") " & vbNewLine &
                        "ORDER BY sj.name; "
                    myCommand.CommandText = CmdText
                    myReader = myCommand.ExecuteReader
                    With myReader
                        Do While .Read
                            ' Reads the columns by position, so the SELECT must keep job_id first,
                            ' read as a Guid, and name second, read as a String.
                            jobList.Add(New clsJob(.GetGuid(0), .GetString(1)))
                        Loop

                        .Close()
                    End With
                End If

                myConnection.Close()
            Finally
                ' The nested Finally blocks dispose of the command and then the connection even
                ' when Open or the read throws.
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try
        Finally
            If myConnection IsNot Nothing Then
                myConnection.Dispose()
            End If
        End Try

        Return jobList
    End Function

    ''' <summary>
    ''' Uses the same connection setup as GetListOfMSDBJobs. The INNER JOIN returns only jobs that
    ''' have a row in the filter table, sorted by name.
    ''' </summary>
    Private Function GetListOfJCJobs() As List(Of clsJob)
        Dim jobList As New List(Of clsJob)
        Dim CmdText As String
        Dim myConnStringBuilder As SqlConnectionStringBuilder
        Dim myConnection As SqlConnection
        Dim myConnString As String
        Dim myCommand As SqlCommand
        Dim myReader As SqlDataReader


        myConnStringBuilder = New SqlConnectionStringBuilder
        With myConnStringBuilder
            .ApplicationName = My.Application.Info.ProductName & "_GetJobs"
            .ConnectTimeout = 30
            .DataSource = My.Settings.JobServer
            .InitialCatalog = "msdb"
            .IntegratedSecurity = True
            .MultipleActiveResultSets = False
            .Pooling = False
            .WorkstationID = My.Computer.Name
        End With
        myConnString = myConnStringBuilder.ConnectionString


        myConnection = New SqlConnection(myConnString)
        Try

            myCommand = New SqlCommand
            Try
                myConnection.Open()
                If myConnection.State = ConnectionState.Open Then
                    myCommand.Connection = myConnection
                    CmdText = "SELECT sj.job_id " & vbNewLine & _
                        vbTab & ", sj.name " & vbNewLine & _
                        "FROM dbo.sysjobs sj " & vbNewLine & _
                        vbTab & "INNER JOIN dbo.sysjobs_ZENNOLIN_filter mf ON sj.job_id = mf.job_id " & vbNewLine & _
                        "ORDER BY sj.name; "
                    myCommand.CommandText = CmdText
                    myReader = myCommand.ExecuteReader
                    With myReader
                        Do While .Read
                            jobList.Add(New clsJob(.GetGuid(0), .GetString(1)))
                        Loop
                        .Close()
                    End With
                End If
                myConnection.Close()
            Finally
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try
        Finally
            If myConnection IsNot Nothing Then
                myConnection.Dispose()
            End If
        End Try

        Return jobList
    End Function

    ''' <summary>
    ''' Moves the selected left-hand job into the filter table. With nothing selected, no database
    ''' call is made, but the lists are still reloaded.
    ''' </summary>
    Private Sub btnAdd_Click(sender As System.Object, e As System.EventArgs) Handles btnAdd.Click

        If Me.lstMSDB.SelectedItem IsNot Nothing Then
            Dim CmdText As String
            Dim myConnStringBuilder As SqlConnectionStringBuilder
            Dim myConnection As SqlConnection
            Dim myConnString As String
            Dim myCommand As SqlCommand

            myConnStringBuilder = New SqlConnectionStringBuilder
            With myConnStringBuilder
                .ApplicationName = My.Application.Info.ProductName & "_GetJobs"
                .ConnectTimeout = 30
                .DataSource = My.Settings.JobServer
                .InitialCatalog = "msdb"
                .IntegratedSecurity = True
                .MultipleActiveResultSets = False
                .Pooling = False
                .WorkstationID = My.Computer.Name
            End With
            myConnString = myConnStringBuilder.ConnectionString


            myConnection = New SqlConnection(myConnString)
            Try

                myCommand = New SqlCommand
                Try
                    myConnection.Open()
                    If myConnection.State = ConnectionState.Open Then
                        myCommand.Connection = myConnection
                        CmdText = "INSERT INTO dbo.sysjobs_ZENNOLIN_filter (job_id) " & vbNewLine & _
                            "VALUES (@JobID); "
                        myCommand.CommandText = CmdText
                        ' The value is the Guid from ValueMember, so SqlParameter infers a
                        ' uniqueidentifier.
                        myCommand.Parameters.Add(New SqlParameter("@JobID", Me.lstMSDB.SelectedValue))
                        ' Only execution errors are caught here. They are shown in a message box,
                        ' and LoadData still runs afterwards.
                        Try
                            myCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            MsgBox(ex.ToString, MsgBoxStyle.Critical)
                        End Try
                    End If
                    myConnection.Close()
                Finally
                    If myCommand IsNot Nothing Then
                        myCommand.Dispose()
                    End If
                End Try
            Finally
                If myConnection IsNot Nothing Then
                    myConnection.Dispose()
                End If
            End Try

        End If

        Me.LoadData()

    End Sub

    ''' <summary>
    ''' Takes the selected right-hand job out of the filter table so that after the reload it
    ''' appears in lstMSDB again.
    ''' </summary>
    Private Sub btnRemove_Click(sender As System.Object, e As System.EventArgs) Handles btnRemove.Click

        If Me.lstJC.SelectedItem IsNot Nothing Then

            Dim CmdText As String
            Dim myConnStringBuilder As SqlConnectionStringBuilder
            Dim myConnection As SqlConnection
            Dim myConnString As String
            Dim myCommand As SqlCommand

            myConnStringBuilder = New SqlConnectionStringBuilder
            With myConnStringBuilder
                .ApplicationName = My.Application.Info.ProductName & "_GetUsers"
                .ConnectTimeout = 30
                .DataSource = My.Settings.JobServer
                .InitialCatalog = "msdb"
                .IntegratedSecurity = True
                .MultipleActiveResultSets = False
                .Pooling = False
                .WorkstationID = My.Computer.Name
            End With
            myConnString = myConnStringBuilder.ConnectionString


            myConnection = New SqlConnection(myConnString)
            Try

                myCommand = New SqlCommand
                Try
                    myConnection.Open()
                    If myConnection.State = ConnectionState.Open Then
                        myCommand.Connection = myConnection
                        ' Removes every filter row with this job_id. If none match, no rows are
                        ' affected and no error is raised.
                        CmdText = "DELETE mf " & vbNewLine & _
                            "FROM dbo.sysjobs_ZENNOLIN_filter mf " & vbNewLine & _
                            "WHERE job_id = @JobID;"
                        myCommand.CommandText = CmdText
                        myCommand.Parameters.Add(New SqlParameter("@JobID", Me.lstJC.SelectedValue))
                        Try
                            myCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            MsgBox(ex.ToString, MsgBoxStyle.Critical)
                        End Try
                    End If
                    myConnection.Close()
                Finally
                    If myCommand IsNot Nothing Then
                        myCommand.Dispose()
                    End If
                End Try
            Finally
                If myConnection IsNot Nothing Then
                    myConnection.Dispose()
                End If
            End Try

        End If

        ' Runs on the UI thread and refreshes both lists whether or not the delete succeeded.
        Me.LoadData()

    End Sub
End Class
