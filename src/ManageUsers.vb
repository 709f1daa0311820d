' Lets the operator move Windows users and groups in the msdb database of the configured job
' server into and out of one hard-coded database role. On load, a background thread calls
' LoadData. LoadData moves itself onto the UI thread, reads the principals outside the role and
' the members inside it, and binds them to the two list boxes. The add and remove buttons each
' open their own connection and pick sp_addrolemember/sp_droprolemember or ALTER ROLE by the
' server's major version. After running the change they call LoadData again, so both lists show
' the server's current state.
Imports System.Threading
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Public Class ManageUsers

    ''' <summary>
    ''' Principals not in the role, bound to lstMSDB; LoadData replaces its Users list on each
    ''' reload rather than editing it.
    ''' </summary>
    Private MSDBUsers As New clsUserList
    ''' <summary>
    ''' Members of the role, bound to lstJC and used as the source for removals.
    ''' </summary>
    Private JCUsers As New clsUserList
    Private iServerVersionMajor As Integer
    ''' <summary>
    ''' Started once from the Load handler; it only hands LoadData back to the UI thread, so the
    ''' Load handler returns before the queries run.
    ''' </summary>
    Private tLoader As Thread

    Private Sub btnDone_Click(sender As Object, e As System.EventArgs) Handles btnDone.Click
        Me.Close()
    End Sub

    Private Sub ManageUsers_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        tLoader = New Thread(AddressOf LoadData)
        tLoader.Start()
    End Sub

    Private Delegate Sub LoadDataDelegate()
    Private Sub LoadData()

        ' From tLoader, this re-enters the method on the UI thread, and Invoke blocks tLoader
        ' until that run ends; the button handlers call it on the UI thread, where it runs
        ' straight through.
        If InvokeRequired Then
            Invoke(New LoadDataDelegate(AddressOf LoadData))
            Exit Sub
        End If

        ' Releases the old bindings before the Users lists are replaced with new List instances
        ' below.
        lstMSDB.DataSource = Nothing
        lstJC.DataSource = Nothing

        ' A failed query is shown here; uncaught, Invoke would rethrow it on tLoader and end the
        ' program. The lists are then left empty.
        Try
            MSDBUsers.Users = Me.GetListOfUsersFromDB
            JCUsers.Users = Me.GetListOfUsersFromDB("agent_job_control_ZENNOLIN")
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Exit Sub
        End Try

        lstMSDB.DataSource = MSDBUsers.Users
        ' DisplayMember and ValueMember name clsUser.Name as text, so renaming that property
        ' breaks the binding without a compile error; SelectedValue, read by the buttons, is this
        ' name.
        lstMSDB.DisplayMember = "Name"
        lstMSDB.ValueMember = "Name"

        lstJC.DataSource = JCUsers.Users
        lstJC.DisplayMember = "Name"
        lstJC.ValueMember = "Name"


    End Sub

    ''' <summary>
    ''' With no Role, returns the Windows users and groups not in agent_job_control_ZENNOLIN. With a
    ''' Role, returns the Windows members of that role. Both are ordered by name, and an empty
    ''' result gives an empty list. The two lists split the principals only when Role is that same
    ''' role name, so keep both spellings in step.
    ''' </summary>
    Private Function GetListOfUsersFromDB(Optional Role As String = Nothing) As Generic.List(Of clsUser)

        Dim UserList As New List(Of clsUser)

        Dim strSQL As String
        Dim strConnection As String


        ' Pooling is off, so each call opens and closes its own physical connection; integrated
        ' security means the query sees msdb as the current Windows user.
        With New SqlConnectionStringBuilder

            .ApplicationName = My.Application.Info.ProductName & "_GetUsers"
            .ConnectTimeout = 30
            .DataSource = My.Settings.JobServer
            .InitialCatalog = "msdb"
            .IntegratedSecurity = True
            .MultipleActiveResultSets = False
            .Pooling = False
            .WorkstationID = My.Computer.Name

            strConnection = .ConnectionString

        End With

        Using sqlConn As New SqlConnection(strConnection)
            Using sqlComm As New SqlCommand

                sqlConn.Open()

                If sqlConn.State = ConnectionState.Open Then

                    sqlComm.Connection = sqlConn

                    If Role IsNot Nothing Then
                        strSQL = "" & _
                                       "SELECT dpm.name " & vbCrLf & _
                                       "FROM sys.database_principals dpm " & vbCrLf & _
                                       "	INNER JOIN sys.database_role_members drm ON dpm.principal_id = drm.member_principal_id " & vbCrLf & _
                                       "	INNER JOIN sys.database_principals dpr ON drm.role_principal_id = dpr.principal_id " & vbCrLf & _
                                       "WHERE dpr.name = @RoleName " & vbCrLf & _
                                       "	AND dpm.type_desc IN " & vbCrLf & _
                                       "	( " & vbCrLf & _
                                       "		 'WINDOWS_GROUP' " & vbCrLf & _
                                       "		, 'WINDOWS_USER' " & vbCrLf & _
                                       "	) " & vbCrLf & _
                                       "ORDER BY dpm.name; "
                    Else
                        strSQL = "" & _
                                       "SELECT dp.name " & vbCrLf & _
                                       "FROM sys.database_principals dp " & vbCrLf & _
                                       "WHERE dp.type_desc IN " & vbCrLf & _
                                       "	( " & vbCrLf & _
                                       "		 'WINDOWS_GROUP' " & vbCrLf & _
                                       "		, 'WINDOWS_USER' " & vbCrLf & _
                                       "	) " & vbCrLf & _
                                       "	AND NOT EXISTS ( " & vbCrLf & _
                                       "		SELECT 1 " & vbCrLf & _
                                       "		FROM sys.database_role_members drm " & vbCrLf & _
                                       "			INNER JOIN sys.database_principals dpr ON drm.role_principal_id = dpr.principal_id " & vbCrLf & _
                                       "		WHERE dpr.name = 'agent_job_control_ZENNOLIN' " & vbCrLf & _
                                       "			AND drm.member_principal_id = dp.principal_id " & vbCrLf & _
                                       "		) " & vbCrLf & _
                                       "ORDER BY dp.name; "
                    End If

                    sqlComm.CommandText = strSQL

                    If Role IsNot Nothing Then
                        ' Only the member query uses @RoleName; the exclusion query writes the
                        ' role name directly in its text.
                        sqlComm.Parameters.Add(New SqlParameter("@RoleName", Role))
                    End If

                    Dim sqlReader As SqlDataReader = sqlComm.ExecuteReader()

                    With sqlReader

                        While .Read

                            ' Column 0 is the principal name; rows are added in reader order, so
                            ' the list keeps the ORDER BY by name.
                            UserList.Add(New clsUser(.GetString(0)))

                        End While

                        .Close()

                    End With

                End If

                sqlConn.Close()

            End Using
        End Using

        Return UserList

    End Function

    Private Sub btnAdd_Click(sender As System.Object, e As System.EventArgs) Handles btnAdd.Click
        ' With nothing selected no SQL runs, but the lists are still reloaded below.
        If lstMSDB.SelectedItem IsNot Nothing Then
            Dim strSQL As String
            Dim strConnection As String


            With New SqlConnectionStringBuilder

                .ApplicationName = My.Application.Info.ProductName & "_GetUsers"
                .ConnectTimeout = 30
                .DataSource = My.Settings.JobServer
                .InitialCatalog = "msdb"
                .IntegratedSecurity = True
                .MultipleActiveResultSets = False
                .Pooling = False
                .WorkstationID = My.Computer.Name

                strConnection = .ConnectionString

            End With

            Using sqlConn As New SqlConnection(strConnection)
                Using sqlComm As New SqlCommand

                    sqlConn.Open()

                    If sqlConn.State = ConnectionState.Open Then

                        sqlComm.Connection = sqlConn

                        ' A major version of 10 or below, or 0 when the version query failed,
                        ' takes the stored-procedure path where both names are parameters; above
                        ' 10, ALTER ROLE is used, and the member name is built into the command
                        ' text.
                        If GetServerVersion() <= 10 Then
                            strSQL = "EXEC sp_addrolemember @rolename = @Role, @membername = @Member;"
                            sqlComm.CommandText = strSQL
                            sqlComm.Parameters.Add(New SqlParameter("@Role", "agent_job_control_ZENNOLIN"))
                            sqlComm.Parameters.Add(New SqlParameter("@Member", lstMSDB.SelectedValue.ToString))
                        Else
                            ' Doubling each ] keeps the name a single bracketed identifier, e.g.
                            ' DOMAIN\a]b becomes [DOMAIN\a]]b].
                            strSQL = "ALTER ROLE agent_job_control_ZENNOLIN ADD MEMBER [" & lstMSDB.SelectedValue.ToString.Replace("]", "]]") & "];"
                            sqlComm.CommandText = strSQL
                        End If

                        ' A failed change is only reported; the connection still closes and
                        ' LoadData reloads both lists from the server, so they show what actually
                        ' happened.
                        Try
                            sqlComm.ExecuteNonQuery()
                        Catch ex As Exception
                            MsgBox(ex.ToString, MsgBoxStyle.Critical)
                        End Try

                    End If

                    sqlConn.Close()

                End Using
            End Using
        End If

        ' Refreshing both lists moves the added name from lstMSDB to lstJC and clears the
        ' selection.
        Me.LoadData()

    End Sub

    ''' <summary>
    ''' Returns the job server's SQL Server major version, querying only until a non-zero value has
    ''' been read.
    ''' </summary>
    Private Function GetServerVersion() As Integer

        ' A Static local in an instance method lives for the life of this form instance; 0 means
        ' unknown, so a 0 result is queried again on the next call.
        Static intVersion As Integer = 0

        Dim strSQL As String
        Dim strConnection As String

        With New SqlConnectionStringBuilder

            .ApplicationName = My.Application.Info.ProductName & "_GetVersion"
            .ConnectTimeout = 30
            .DataSource = My.Settings.JobServer
            ' Only SERVERPROPERTY is read, so any database will do; msdb access isn't needed for
            ' this query.
            .InitialCatalog = "tempdb"
            .IntegratedSecurity = True
            .MultipleActiveResultSets = False
            .Pooling = False
            .WorkstationID = My.Computer.Name

            strConnection = .ConnectionString

        End With

        If intVersion = 0 Then
            Using sqlConn As New SqlConnection(strConnection)
                Using sqlComm As New SqlCommand

                    sqlConn.Open()

                    If sqlConn.State = ConnectionState.Open Then

                        sqlComm.Connection = sqlConn

                        ' Takes the digits before the first dot of ProductVersion, e.g.
                        ' 10.50.1600.1 gives 10 and 11.0.2100.60 gives 11; if the conversion
                        ' fails, the CATCH block returns 0 instead of raising an error.
                        strSQL = "" & _
                            "DECLARE @Version VARCHAR(30); " & vbCrLf & _
                            "BEGIN TRY " & vbCrLf & _
                            "	SET @Version = CONVERT(VARCHAR(30), SERVERPROPERTY('ProductVersion')); " & vbCrLf & _
                            "	SELECT CONVERT(INT, SUBSTRING(@Version, 1, CHARINDEX('.', @Version) - 1)); " & vbCrLf & _
                            "END TRY " & vbCrLf & _
                            "BEGIN CATCH " & vbCrLf & _
                            "	SELECT CONVERT(INT, 0); " & vbCrLf & _
                            "END CATCH "

                        sqlComm.CommandText = strSQL

                        Dim sqlReader As SqlDataReader = sqlComm.ExecuteReader()

                        With sqlReader

                            ' The batch yields one row, so the loop stores one value.
                            While .Read

                                intVersion = .GetInt32(0)

                            End While

                        End With

                    End If

                End Using
            End Using
        End If

        GetServerVersion = intVersion

    End Function

    Private Sub btnRemove_Click(sender As System.Object, e As System.EventArgs) Handles btnRemove.Click
        ' Mirrors btnAdd_Click, acting on the selection in lstJC, the role members.
        If lstJC.SelectedItem IsNot Nothing Then
            Dim strSQL As String
            Dim strConnection As String


            With New SqlConnectionStringBuilder

                .ApplicationName = My.Application.Info.ProductName & "_GetUsers"
                .ConnectTimeout = 30
                .DataSource = My.Settings.JobServer
                .InitialCatalog = "msdb"
                .IntegratedSecurity = True
                .MultipleActiveResultSets = False
                .Pooling = False
                .WorkstationID = My.Computer.Name

                strConnection = .ConnectionString

            End With

            Using sqlConn As New SqlConnection(strConnection)
                Using sqlComm As New SqlCommand

                    sqlConn.Open()

                    If sqlConn.State = ConnectionState.Open Then

                        sqlComm.Connection = sqlConn

                        ' Same version split as the add handler, using sp_droprolemember on the
                        ' older path and DROP MEMBER on the newer path.
                        If GetServerVersion() <= 10 Then
                            strSQL = "EXEC sp_droprolemember @rolename = @Role, @membername = @Member;"
                            sqlComm.CommandText = strSQL
                            sqlComm.Parameters.Add(New SqlParameter("@Role", "agent_job_control_ZENNOLIN"))
                            sqlComm.Parameters.Add(New SqlParameter("@Member", lstJC.SelectedValue.ToString))
                        Else
                            strSQL = "ALTER ROLE agent_job_control_ZENNOLIN DROP MEMBER [" & lstJC.SelectedValue.ToString.Replace("]", "]]") & "];"
                            sqlComm.CommandText = strSQL
                        End If

                        Try
                            sqlComm.ExecuteNonQuery()
                        Catch ex As Exception
                            MsgBox(ex.ToString, MsgBoxStyle.Critical)
                        End Try

                    End If

                    sqlConn.Close()

                End Using
            End Using
        End If

        ' Reloading moves the removed name back into lstMSDB, since it no longer belongs to the
        ' role.
        Me.LoadData()

    End Sub

    ''' <summary>
    ''' Holder for one bound list; the constructor starts Users empty, so binding before a load
    ''' shows nothing rather than failing.
    ''' </summary>
    Private Class clsUserList

        Public Property Users As Generic.List(Of clsUser)

        Public Sub New()
            Me.Users = New Generic.List(Of clsUser)
        End Sub

    End Class

    Private Class clsUser

        ''' <summary>
        ''' Principal name as returned by the server; it is both the displayed text and the value
        ''' the buttons send back in SQL.
        ''' </summary>
        Public Property Name As String

        Public Sub New()
        End Sub

        Public Sub New(Username As String)
            Me.New()
            Me.Name = Username
        End Sub

    End Class

End Class
