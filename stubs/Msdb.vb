' STAND-IN: the state of the SQL Server stand-in (logins, msdb's principals, roles, tables,
' procedures and Agent jobs), read from a data file, and the statements that SQLServerJobs sends,
' done on that state as SQL Server does them. A statement it does not know fails with an error.
' SQL Server Agent is stood in by Job.Run: each step's command runs through /bin/sh.
Imports System.Diagnostics
Imports System.Threading

Public Class Job
    Public Id As Guid, Name As String, Description As String, Enabled As Boolean, StartStep As Integer
    Public Steps As New List(Of Tuple(Of Integer, String, String))
    Public CurrentStep As Integer, Process As Process, Canceled As Boolean
    Public LastRunDate As Integer, LastRunTime As Integer, LastRunOutcome As Integer = 5
    Public Running As Boolean
End Class

Public Class HistoryRow
    Public JobId As Guid, StepId As Integer, StepName As String, RunStatus As Integer, RunDate As Integer, RunTime As Integer, Message As String
End Class

Public Class Table
    Public Rows As New List(Of Dictionary(Of String, Object))
    ''' <summary>Foreign keys: constraint name, referenced table, referenced column, column.</summary>
    Public Keys As New List(Of String())
End Class

Public Class Msdb
    Public Version As String
    Public ReadOnly Logins As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Principals As New List(Of KeyValuePair(Of String, String))
    Public ReadOnly Members As New List(Of KeyValuePair(Of String, String))
    Public ReadOnly Tables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Procedures As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Grants As New List(Of KeyValuePair(Of String, String))
    Public ReadOnly Jobs As New List(Of Job)
    Public ReadOnly History As New List(Of HistoryRow)
    Private nextObjectId As Integer = 245575913

    Public Sub New(data As XDocument)
        Dim root = data.Root
        Version = root.@version
        For Each e In root.Elements("login")
            Logins(e.@name) = e.@sysadmin = "1"
        Next
        For Each e In root.Elements("principal")
            Principals.Add(New KeyValuePair(Of String, String)(e.@name, e.@type))
            For Each m In e.Elements("member")
                Members.Add(New KeyValuePair(Of String, String)(e.@name, m.@name))
            Next
        Next
        For Each e In root.Elements("job")
            Dim j As New Job With {.Id = New Guid(e.@id), .Name = e.@name, .Description = e.@description, .Enabled = e.@enabled = "1", .StartStep = CInt(e.@start_step)}
            For Each s In e.Elements("step")
                j.Steps.Add(Tuple.Create(CInt(s.@id), s.@name, s.Value))
            Next
            Jobs.Add(j)
        Next
        For Each e In root.Elements("table")
            Dim t As New Table
            For Each k In e.Elements("key")
                t.Keys.Add({k.@name, k.@table, k.@column, k.@on})
            Next
            For Each r In e.Elements("row")
                t.Rows.Add(r.Attributes().ToDictionary(Function(a) a.Name.LocalName, Function(a) Typed(a.Value), StringComparer.OrdinalIgnoreCase))
            Next
            Tables(e.@name) = t
        Next
        For Each e In root.Elements("procedure")
            Procedures(e.@name) = NewObjectId()
            For Each g In e.Elements("grant")
                Grants.Add(New KeyValuePair(Of String, String)(e.@name, g.@to))
            Next
        Next
    End Sub

    Private Shared Function Typed(value As String) As Object
        Dim g As Guid, i As Integer
        If Guid.TryParse(value, g) Then Return g
        If Integer.TryParse(value, i) Then Return i
        Return value
    End Function
    Private Function NewObjectId() As Integer
        nextObjectId += 16000057
        Return nextObjectId
    End Function

    Public Function CanLogin(login As String) As Boolean
        Return login IsNot Nothing AndAlso Logins.ContainsKey(login)
    End Function
    Private Function IsSysadmin(s As Session) As Boolean
        Return Logins(s.Login)
    End Function
    Private Function CanExecute(s As Session, procedure As String) As Boolean
        Return IsSysadmin(s) OrElse Grants.Any(Function(g) g.Key.Equals(procedure, StringComparison.OrdinalIgnoreCase) AndAlso
            (g.Value.Equals(s.Login, StringComparison.OrdinalIgnoreCase) OrElse Members.Any(Function(m) m.Key = g.Value AndAlso m.Value.Equals(s.Login, StringComparison.OrdinalIgnoreCase))))
    End Function

    ''' <summary>Tables and procedures a plain user reads or changes directly need rights it lacks here; sysadmin has all.</summary>
    Private Sub Demand(s As Session, permission As String, objectName As String)
        If Not IsSysadmin(s) Then Throw New SqlError(229, 14, "The " & permission & " permission was denied on the object '" & objectName & "', database 'msdb', schema 'dbo'.", 5)
    End Sub
    Private Function TableOf(name As String, Optional shownAs As String = Nothing) As Table
        If Not Tables.ContainsKey(name) Then Throw New SqlError(208, 16, "Invalid object name '" & If(shownAs, "dbo." & name) & "'.")
        Return Tables(name)
    End Function
    Private Function Filtered(id As Guid, Optional shownAs As String = "msdb.dbo.sysjobs_ZENNOLIN_filter") As Boolean
        Return TableOf("sysjobs_ZENNOLIN_filter", shownAs).Rows.Any(Function(r) r("job_id").Equals(id))
    End Function

    ''' <summary>Comments dropped, white space folded, and none left beside punctuation.</summary>
    Public Shared Function Normalize(sql As String) As String
        sql = Regex.Replace(sql, "/\*.*?\*/|--[^\n]*", " ", RegexOptions.Singleline)
        sql = Regex.Replace(sql, "\s+", " ").Trim()
        Return Regex.Replace(sql, "\s*([(),=;])\s*", "$1")
    End Function

    Public Sub Execute(s As Session, sql As String, parameters As Dictionary(Of String, Object), result As TokenWriter)
        SyncLock Me
            Dim text = Normalize(sql)
            Dim m = Regex.Match(text, "^CREATE PROCEDURE dbo\.(\w+)", RegexOptions.IgnoreCase)
            If m.Success Then
                ' Only sysadmin may create a procedure here. SQL Server would also let a db_owner
                ' or db_ddladmin member create one, or a user granted CREATE PROCEDURE with ALTER
                ' on the schema.
                If Not IsSysadmin(s) Then Throw New SqlError(262, 14, "CREATE PROCEDURE permission denied in database 'msdb'.")
                If Procedures.ContainsKey(m.Groups(1).Value) OrElse Tables.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(2714, 16, "There is already an object named '" & m.Groups(1).Value & "' in the database.", 3)
                Procedures(m.Groups(1).Value) = NewObjectId()
                Return
            End If
            If Query(s, text.TrimEnd(";"c), parameters, result) Then Return
            For Each part In Regex.Split(text, ";(?=(?:[^']*'[^']*')*[^']*$)").Where(Function(x) x <> "")
                Statement(s, part, parameters, result)
            Next
        End SyncLock
    End Sub

    Private Function Value(parameters As Dictionary(Of String, Object), name As String) As Object
        If Not parameters.ContainsKey(name) Then Throw New SqlError(137, 15, "Must declare the scalar variable ""@" & name & """.", 2)
        Return parameters(name)
    End Function

    ''' <summary>The SELECT batches, recognised whole.</summary>
    Private Function Query(s As Session, text As String, parameters As Dictionary(Of String, Object), result As TokenWriter) As Boolean
        If text.Contains("sys.fn_my_permissions('dbo.sysjobs','OBJECT')") AndAlso text.StartsWith("SELECT ObjectName=") Then
            ' OBJECT_ID is NULL for an object the caller may not see; EXECUTE makes a procedure visible.
            Dim rows As New List(Of Object())
            For Each o As Match In Regex.Matches(text, "SELECT (?:ObjectName=)?'([^']+)',(?:ObjectID=)?COALESCE\(OBJECT_ID\('dbo\.(\w+)'\),0\)")
                Dim name = o.Groups(2).Value
                ' A name in the list that is a table gives 0 here even for sysadmin. In SQL
                ' Server, OBJECT_ID returns the table's id to any caller holding some permission
                ' on it.
                rows.Add({o.Groups(1).Value, If(Procedures.ContainsKey(name) AndAlso CanExecute(s, name), Procedures(name), 0)})
            Next
            ' The count is 1 only for sysadmin. In SQL Server a user explicitly granted CONTROL on
            ' dbo.sysjobs would count as well.
            If text.Contains("SELECT 'ControlPermissions',(SELECT COUNT(1)FROM sys.fn_my_permissions('dbo.sysjobs','OBJECT')p WHERE p.permission_name='CONTROL')") Then rows.Add({"ControlPermissions", If(IsSysadmin(s), 1, 0)})
            result.ResultSet({{"ObjectName", "nvarchar"}, {"ObjectID", "int"}}, rows)
            Return True
        End If
        If text.StartsWith("DECLARE @Version VARCHAR(30);BEGIN TRY SET @Version=CONVERT(VARCHAR(30),SERVERPROPERTY('ProductVersion'))") Then
            result.ResultSet({{"", "int"}}, {New Object() {CInt(Version.Split("."c)(0))}})
            Return True
        End If
        Dim m = Regex.Match(text, "^SELECT sj\.job_id,sj\.name FROM dbo\.sysjobs sj (WHERE NOT EXISTS\(SELECT 1 FROM dbo\.(\w+) mf WHERE mf\.job_id=sj\.job_id\)|INNER JOIN dbo\.(\w+) mf ON sj\.job_id=mf\.job_id )ORDER BY sj\.name$")
        If m.Success Then
            Demand(s, "SELECT", "sysjobs")
            Dim filter = TableOf(m.Groups(2).Value & m.Groups(3).Value)
            Dim inFilter = m.Groups(3).Success
            result.ResultSet({{"job_id", "uniqueidentifier"}, {"name", "nvarchar"}},
                             From j In Jobs From r In filter.Rows.Where(Function(x) x("job_id").Equals(j.Id)).DefaultIfEmpty()
                             Where (r IsNot Nothing) = inFilter Order By j.Name Select New Object() {j.Id, j.Name})
            Return True
        End If
        Dim windows = {"WINDOWS_GROUP", "WINDOWS_USER"}
        If text = "SELECT dpm.name FROM sys.database_principals dpm INNER JOIN sys.database_role_members drm ON dpm.principal_id=drm.member_principal_id INNER JOIN sys.database_principals dpr ON drm.role_principal_id=dpr.principal_id WHERE dpr.name=@RoleName AND dpm.type_desc IN('WINDOWS_GROUP','WINDOWS_USER')ORDER BY dpm.name" Then
            Dim role = Value(parameters, "RoleName")
            result.ResultSet({{"name", "nvarchar"}}, From p In Principals Where windows.Contains(p.Value) AndAlso Members.Contains(New KeyValuePair(Of String, String)(role, p.Key)) Order By p.Key Select New Object() {p.Key})
            Return True
        End If
        m = Regex.Match(text, "^SELECT dp\.name FROM sys\.database_principals dp WHERE dp\.type_desc IN\('WINDOWS_GROUP','WINDOWS_USER'\)AND NOT EXISTS\(SELECT 1 FROM sys\.database_role_members drm INNER JOIN sys\.database_principals dpr ON drm\.role_principal_id=dpr\.principal_id WHERE dpr\.name='(\w+)' AND drm\.member_principal_id=dp\.principal_id\)ORDER BY dp\.name$")
        If m.Success Then
            result.ResultSet({{"name", "nvarchar"}}, From p In Principals Where windows.Contains(p.Value) AndAlso Not Members.Contains(New KeyValuePair(Of String, String)(m.Groups(1).Value, p.Key)) Order By p.Key Select New Object() {p.Key})
            Return True
        End If
        Return False
    End Function

    Private Sub Statement(s As Session, text As String, parameters As Dictionary(Of String, Object), result As TokenWriter)
        Dim m = Regex.Match(text, "^IF OBJECT_ID\('dbo\.(\w+)'\)IS NOT NULL DROP (TABLE|PROCEDURE) dbo\.(\w+)$")
        If m.Success Then
            Dim name = m.Groups(3).Value, isTable = m.Groups(2).Value = "TABLE"
            If Not (Tables.ContainsKey(m.Groups(1).Value) OrElse Procedures.ContainsKey(m.Groups(1).Value)) Then Return
            If Not IsSysadmin(s) Then Throw New SqlError(3701, 11, "Cannot drop the " & m.Groups(2).Value.ToLower() & " '" & name & "', because it does not exist or you do not have permission.", 5)
            If isTable AndAlso Tables.ContainsKey(name) Then
                Dim referencing = Tables.FirstOrDefault(Function(t) t.Value.Keys.Any(Function(k) k(1).Equals(name, StringComparison.OrdinalIgnoreCase)))
                If referencing.Value IsNot Nothing Then Throw New SqlError(3726, 16, "Could not drop object 'dbo." & name & "' because it is referenced by a FOREIGN KEY constraint.")
                Tables.Remove(name)
            ElseIf Not isTable AndAlso Procedures.ContainsKey(name) Then
                Procedures.Remove(name)
                Grants.RemoveAll(Function(g) g.Key.Equals(name, StringComparison.OrdinalIgnoreCase))
            Else
                Throw New SqlError(3701, 11, "Cannot drop the " & m.Groups(2).Value.ToLower() & " '" & name & "', because it does not exist or you do not have permission.", 5)
            End If
            Return
        End If
        m = Regex.Match(text, "^CREATE TABLE dbo\.(\w+)\((.*)\)ON \[PRIMARY\]$")
        If m.Success Then
            ' As with procedures, only sysadmin may create a table here, where SQL Server would
            ' also accept db_owner, db_ddladmin or a CREATE TABLE grant.
            If Not IsSysadmin(s) Then Throw New SqlError(262, 14, "CREATE TABLE permission denied in database 'msdb'.")
            If Tables.ContainsKey(m.Groups(1).Value) OrElse Procedures.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(2714, 16, "There is already an object named '" & m.Groups(1).Value & "' in the database.", 6)
            Dim t As New Table
            For Each k As Match In Regex.Matches(m.Groups(2).Value, "(?:^|,)(\w+) [^,]*?CONSTRAINT (\w+) FOREIGN KEY REFERENCES dbo\.(\w+)\((\w+)\)")
                If k.Groups(3).Value <> "sysjobs" Then TableOf(k.Groups(3).Value)
                t.Keys.Add({k.Groups(2).Value, k.Groups(3).Value, k.Groups(4).Value, k.Groups(1).Value})
            Next
            Tables(m.Groups(1).Value) = t
            Return
        End If
        m = Regex.Match(text, "^INSERT INTO dbo\.(\w+)\(([\w,]+)\)VALUES\((.*)\)$")
        If m.Success Then
            Demand(s, "INSERT", m.Groups(1).Value)
            Dim t = TableOf(m.Groups(1).Value)
            Insert(t, m.Groups(2).Value.Split(","c), m.Groups(3).Value.Split(","c).Select(Function(v) If(v.StartsWith("@"), Value(parameters, v.Substring(1)), If(v.StartsWith("'"), v.Trim("'"c), CObj(CInt(v))))).ToArray())
            result.Done(&H11, 1)
            Return
        End If
        m = Regex.Match(text, "^CREATE INDEX (\w+) ON dbo\.(\w+)\((\w+)\)$")
        If m.Success Then
            ' No index is recorded. Once the caller and the table pass, the statement succeeds and
            ' changes nothing, whereas SQL Server builds the index and fails on a duplicate index
            ' name.
            If Not IsSysadmin(s) Then Throw New SqlError(1088, 16, "Cannot find the object ""dbo." & m.Groups(2).Value & """ because it does not exist or you do not have permissions.", 12)
            TableOf(m.Groups(2).Value)
            Return
        End If
        m = Regex.Match(text, "^IF NOT EXISTS\(SELECT 1 FROM sys\.database_principals dp WHERE dp\.name='(\w+)'\)CREATE ROLE (\w+) AUTHORIZATION \[dbo\]$")
        If m.Success Then
            If Principals.Any(Function(p) p.Key = m.Groups(1).Value) Then Return
            If Not IsSysadmin(s) Then Throw New SqlError(15247, 16, "User does not have permission to perform this action.")
            Principals.Add(New KeyValuePair(Of String, String)(m.Groups(2).Value, "DATABASE_ROLE"))
            Return
        End If
        m = Regex.Match(text, "^GRANT EXECUTE ON dbo\.(\w+) TO (\w+)$")
        If m.Success Then
            If Not IsSysadmin(s) Then Throw New SqlError(15151, 16, "Cannot find the object '" & m.Groups(1).Value & "', because it does not exist or you do not have permission.")
            If Not Procedures.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(15151, 16, "Cannot find the object '" & m.Groups(1).Value & "', because it does not exist or you do not have permission.")
            If Not Principals.Any(Function(p) p.Key = m.Groups(2).Value) Then Throw New SqlError(15151, 16, "Cannot find the user '" & m.Groups(2).Value & "', because it does not exist or you do not have permission.")
            Grants.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, m.Groups(2).Value))
            Return
        End If
        m = Regex.Match(text, "^DELETE mf FROM dbo\.(\w+) mf WHERE job_id=@(\w+)$")
        If m.Success Then
            Demand(s, "DELETE", m.Groups(1).Value)
            Dim id = Value(parameters, m.Groups(2).Value)
            ' Rows are removed without looking at foreign keys in other tables that point at this
            ' one. SQL Server rejects such a DELETE with error 547.
            result.Done(&H11, TableOf(m.Groups(1).Value).Rows.RemoveAll(Function(r) r("job_id").Equals(id)))
            Return
        End If
        m = Regex.Match(text, "^EXEC (sp_addrolemember|sp_droprolemember) @rolename=@(\w+),@membername=@(\w+)$")
        If m.Success Then
            RoleMember(s, m.Groups(1).Value = "sp_addrolemember", Value(parameters, m.Groups(2).Value).ToString(), Value(parameters, m.Groups(3).Value).ToString(), True)
            Return
        End If
        m = Regex.Match(text, "^ALTER ROLE (\w+) (ADD|DROP) MEMBER \[((?:[^\]]|\]\])+)\]$")
        If m.Success Then
            RoleMember(s, m.Groups(2).Value = "ADD", m.Groups(1).Value, m.Groups(3).Value.Replace("]]", "]"), False)
            Return
        End If
        m = Regex.Match(text, "^EXEC dbo\.(\w+)(?: @(\w+))?$")
        If m.Success Then
            Dim name = m.Groups(1).Value
            If Not Procedures.ContainsKey(name) Then Throw New SqlError(2812, 16, "Could not find stored procedure 'dbo." & name & "'.", 62)
            If Not CanExecute(s, name) Then Throw New SqlError(229, 14, "The EXECUTE permission was denied on the object '" & name & "', database 'msdb', schema 'dbo'.", 5)
            Dim id As Guid = If(m.Groups(2).Success, CType(Value(parameters, m.Groups(2).Value), Guid), Guid.Empty)
            Select Case name
                Case "cp_s_ZENNOLIN_job_list" : JobList(result)
                Case "cp_s_ZENNOLIN_job_status" : JobStatus(id, result)
                Case "cp_e_ZENNOLIN_start_job" : StartOrStop(s, id, True, result)
                Case "cp_e_ZENNOLIN_stop_job" : StartOrStop(s, id, False, result)
                Case "cp_s_ZENNOLIN_get_job_outcome" : JobOutcome(id, result)
                Case Else : Throw New SqlError(50000, 16, "The stand-in does not run the body of dbo." & name & ".")
            End Select
            Return
        End If
        Throw New SqlError(50000, 16, "The stand-in does not know this statement: " & text)
    End Sub

    ''' <summary>
    ''' Table keeps no column list, types, NOT NULL rules or defaults, so only foreign keys are
    ''' checked. SQL Server would also reject unknown columns, mistyped values and missing required
    ''' values. The values from INSERT text are parameters, quote-trimmed strings without escape
    ''' handling, or integers.
    ''' </summary>
    Private Function Insert(t As Table, columns As String(), values As Object()) As Dictionary(Of String, Object)
        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To columns.Length - 1
            row(columns(i)) = values(i)
        Next
        For Each k In t.Keys
            Dim v = row(k(3))
            Dim found = If(k(1) = "sysjobs", Jobs.Any(Function(j) j.Id.Equals(v)), TableOf(k(1)).Rows.Any(Function(r) r(k(2)).Equals(v)))
            If Not found Then Throw New SqlError(547, 16, "The INSERT statement conflicted with the FOREIGN KEY constraint """ & k(0) & """. The conflict occurred in database ""msdb"", table ""dbo." & k(1) & """, column '" & k(2) & "'.", 0)
        Next
        t.Rows.Add(row)
        Return row
    End Function

    Private Sub RoleMember(s As Session, add As Boolean, role As String, member As String, storedProcedure As Boolean)
        If Not Principals.Any(Function(p) p.Key = role AndAlso p.Value = "DATABASE_ROLE") Then
            If storedProcedure Then Throw New SqlError(15014, 16, "The role '" & role & "' does not exist in the current database.")
            Throw New SqlError(15151, 16, "Cannot alter the role '" & role & "', because it does not exist or you do not have permission.")
        End If
        If Not IsSysadmin(s) Then Throw New SqlError(15151, 16, "Cannot alter the role '" & role & "', because it does not exist or you do not have permission.")
        If Not Principals.Any(Function(p) p.Key.Equals(member, StringComparison.OrdinalIgnoreCase)) Then
            If storedProcedure AndAlso add Then Throw New SqlError(15410, 11, "User or role '" & member & "' does not exist in this database.")
            Throw New SqlError(15151, 16, "Cannot " & If(add, "add", "drop") & " the principal '" & member & "', because it does not exist or you do not have permission.")
        End If
        Dim pair = New KeyValuePair(Of String, String)(role, Principals.First(Function(p) p.Key.Equals(member, StringComparison.OrdinalIgnoreCase)).Key)
        If add AndAlso Not Members.Contains(pair) Then Members.Add(pair)
        If Not add Then Members.Remove(pair)
    End Sub

    ''' <summary>msdb.dbo.agent_datetime: an integer date yyyymmdd and time hhmmss as a datetime.</summary>
    Public Shared Function AgentDateTime(runDate As Integer, runTime As Integer) As Date
        Return New Date(runDate \ 10000, runDate \ 100 Mod 100, runDate Mod 100, runTime \ 10000, runTime \ 100 Mod 100, runTime Mod 100)
    End Function

    Private Sub JobList(result As TokenWriter)
        Dim filter = TableOf("sysjobs_ZENNOLIN_filter", "msdb.dbo.sysjobs_ZENNOLIN_filter")
        result.ResultSet({{"JobID", "uniqueidentifier"}, {"JobName", "nvarchar"}, {"JobDescription", "nvarchar"}, {"IsEnabled", "bit"}, {"LastRunDate", "datetime"}},
                         From j In Jobs From r In filter.Rows Where r("job_id").Equals(j.Id) Order By j.Name
                         Let last = History.Where(Function(h) h.JobId = j.Id).OrderByDescending(Function(h) h.RunDate).ThenByDescending(Function(h) h.RunTime).FirstOrDefault()
                         Select New Object() {j.Id, j.Name, j.Description, j.Enabled, If(last IsNot Nothing AndAlso last.RunDate > 0, CObj(AgentDateTime(last.RunDate, last.RunTime)), Nothing)})
    End Sub

    Private Function NotValid(id As Guid) As SqlError
        Return New SqlError(50000, 11, id.ToString().ToUpperInvariant() & " is not a valid job identifier.")
    End Function

    Private Sub JobStatus(id As Guid, result As TokenWriter)
        If Not Filtered(id) Then Throw NotValid(id)
        Dim j = Jobs.First(Function(x) x.Id = id)
        Dim running = j.Running
        result.ResultSet({{"JobID", "uniqueidentifier"}, {"JobName", "nvarchar"}, {"JobEnabled", "tinyint"}, {"JobDescription", "nvarchar"}, {"StartStepID", "int"},
                          {"last_run_date_time", "datetime"}, {"last_run_outcome", "int"}, {"current_execution_status", "int"}, {"current_execution_step", "int"},
                          {"current_execution_step_name", "nvarchar"}, {"current_retry_attempt", "int"}},
                         {New Object() {j.Id, j.Name, If(j.Enabled, 1, 0), j.Description, j.StartStep, If(j.LastRunDate > 0, CObj(AgentDateTime(j.LastRunDate, j.LastRunTime)), Nothing),
                                        j.LastRunOutcome, If(running, 1, 4), If(running, j.CurrentStep, 0), If(running, j.Steps.First(Function(x) x.Item1 = j.CurrentStep).Item2, Nothing), 0}})
    End Sub

    Private Sub JobOutcome(id As Guid, result As TokenWriter)
        result.ResultSet({{"job_id", "uniqueidentifier"}, {"Job Name", "nvarchar"}, {"Step Name", "nvarchar"}, {"message", "nvarchar"}},
                         (From h In History Join j In Jobs On h.JobId Equals j.Id Where j.Id = id
                          Order By AgentDateTime(h.RunDate, h.RunTime) Descending, h.StepId Descending
                          Select New Object() {j.Id, j.Name, h.StepName, h.Message}).Take(1))
    End Sub

    ''' <summary>cp_e_..._start_job and _stop_job: the filter check, the log row, then sp_start_job or sp_stop_job.</summary>
    Private Sub StartOrStop(s As Session, id As Guid, start As Boolean, result As TokenWriter)
        If Not (Filtered(id, "dbo.sysjobs_ZENNOLIN_filter") AndAlso Jobs.Any(Function(x) x.Id = id)) Then Throw NotValid(id)
        Insert(TableOf("sysjobs_ZENNOLIN_log"), {"job_id", "JobActionDateTime", "ActionBy", "ActionAs", "ActionTypeID"}, {id, Date.Now, s.Login, "dbo", If(start, 1, 2)})
        Dim j = Jobs.First(Function(x) x.Id = id)
        If start Then
            If j.Running Then Throw New SqlError(22022, 16, "SQLServerAgent Error: Request to run job " & j.Name & " (from User " & s.Login & ") refused because the job is already running from a request by User " & s.Login & ".")
            j.Running = True : j.Canceled = False : j.CurrentStep = j.StartStep
            Call New Thread(Sub() Run(j, s.Login)) With {.IsBackground = True}.Start()
            result.Message(22022, 1, 0, "Job '" & j.Name & "' started successfully.")
        Else
            If Not j.Running Then Throw New SqlError(22022, 16, "SQLServerAgent Error: Request to stop job " & j.Name & " (from User " & s.Login & ") refused because the job is not currently running.")
            j.Canceled = True
            If j.Process IsNot Nothing Then Process.Start("kill", "-KILL -- -" & j.Process.Id).WaitForExit()
            result.Message(22022, 1, 0, "Job '" & j.Name & "' stopped successfully.")
        End If
    End Sub

    ''' <summary>The Agent: runs the steps from the start step through /bin/sh; exit 0 goes on, anything else fails the job.</summary>
    Private Sub Run(j As Job, invokedBy As String)
        Dim started = Date.Now, outcome = 1, stepId = j.StartStep
        Dim stamp = Function(d As Date) Tuple.Create(d.Year * 10000 + d.Month * 100 + d.Day, d.Hour * 10000 + d.Minute * 100 + d.Second)
        Do
            Dim [step] = j.Steps.FirstOrDefault(Function(x) x.Item1 = stepId)
            If [step] Is Nothing Then Exit Do
            Dim stepStart = stamp(Date.Now)
            Dim p As New Process With {.StartInfo = New ProcessStartInfo("setsid", "/bin/sh -c """ & [step].Item3.Replace("""", "\""") & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}}
            Dim output As New StringBuilder
            AddHandler p.OutputDataReceived, Sub(o, e) If e.Data IsNot Nothing Then SyncLock output : output.AppendLine(e.Data) : End SyncLock
            AddHandler p.ErrorDataReceived, Sub(o, e) If e.Data IsNot Nothing Then SyncLock output : output.AppendLine(e.Data) : End SyncLock
            SyncLock Me
                j.CurrentStep = stepId
                p.Start()
                j.Process = p
            End SyncLock
            p.BeginOutputReadLine() : p.BeginErrorReadLine()
            p.WaitForExit()
            Dim status = If(j.Canceled, 3, If(p.ExitCode = 0, 1, 0))
            SyncLock Me
                j.Process = Nothing
                History.Add(New HistoryRow With {.JobId = j.Id, .StepId = stepId, .StepName = [step].Item2, .RunStatus = status, .RunDate = stepStart.Item1, .RunTime = stepStart.Item2,
                            .Message = "Executed as user: " & invokedBy & ". " & output.ToString().Trim() & If(status = 1, " Process Exit Code 0.  The step succeeded.", If(status = 3, " The step was canceled.", " Process Exit Code " & p.ExitCode & ".  The step failed."))})
            End SyncLock
            If status <> 1 Then outcome = status : Exit Do
            ' The next step is always the current id plus one. No on-success or on-fail action and
            ' no retry count is consulted, unlike SQL Server Agent, which follows each step's
            ' on_success_action, on_fail_action and retry_attempts.
            stepId += 1
        Loop
        SyncLock Me
            Dim at = stamp(started)
            History.Add(New HistoryRow With {.JobId = j.Id, .StepId = 0, .StepName = "(Job outcome)", .RunStatus = outcome, .RunDate = at.Item1, .RunTime = at.Item2,
                        .Message = "The job " & {"failed", "succeeded", "", "was cancelled"}(outcome) & ".  The Job was invoked by User " & invokedBy & ".  The last step to run was step " & j.CurrentStep & "."})
            j.LastRunDate = at.Item1 : j.LastRunTime = at.Item2 : j.LastRunOutcome = outcome
            j.Running = False
        End SyncLock
    End Sub
End Class
