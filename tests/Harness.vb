Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts the SQL Server stand-in on a free loopback port, signs in as one of its Windows logins,
''' runs the program's forms on a UI thread, and answers the program's MsgBox prompts
''' (Yes, No or OK), keeping each prompt's text.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Msdb As Msdb
    Public ReadOnly Port As Integer
    Public ReadOnly Prompts As New List(Of String)
    Public Answer As DialogResult = DialogResult.Yes
    Private ReadOnly listener As TcpListener
    Private answering As Boolean = True

    Public Sub New(Optional login As String = "dba", Optional configure As Action(Of Msdb) = Nothing)
        Msdb = New Msdb(XDocument.Load(Path.Combine(Folder, "msdb.xml")))
        If configure IsNot Nothing Then configure(Msdb)
        listener = Program.Listen(Msdb, 0)
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        SQLServerJobs.My.MySettings.Default.JobServer = "localhost," & Port
        SignIn(login)
        Dim t As New Thread(AddressOf AnswerPrompts) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Takes no more connections, as a server that cannot be reached; open ones go on.</summary>
    Public Sub StopListening()
        listener.Stop()
    End Sub

    Public Shared Sub SignIn(login As String)
        Dim file = Path.Combine(Path.GetTempPath(), "standin-" & login & ".ntlm")
        IO.File.WriteAllText(file, "STANDIN:" & login & ":secret")
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", file)
    End Sub

    ''' <summary>Takes the support objects away, as on a server where they were never created.</summary>
    Public Shared Sub WithoutSupportObjects(m As Msdb)
        m.Tables.Clear() : m.Procedures.Clear() : m.Grants.Clear()
        m.Principals.RemoveAll(Function(p) p.Value = "DATABASE_ROLE")
        m.Members.Clear()
    End Sub

    Private Sub AnswerPrompts()
        Dim seen As New HashSet(Of Form)
        While answering
            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso seen.Add(f) Then
                    Dim text = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                    Dim buttons = CType(f.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), MessageBoxButtons)
                    SyncLock Prompts
                        Prompts.Add(text)
                    End SyncLock
                    f.BeginInvoke(Sub() f.DialogResult = If(buttons = MessageBoxButtons.YesNo, Answer, DialogResult.OK))
                End If
            Next
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' One UI thread serves every test's forms, as one program's forms share one thread: Mono's X11
    ''' driver can hang in ProcessGraphicsExpose when several threads pump the same display.
    ''' </summary>
    Private Shared ReadOnly ui As Control = StartUi()

    Private Shared Function StartUi() As Control
        Dim marshal As Control = Nothing
        Dim thread As New Thread(Sub()
                                     marshal = New Control()
                                     marshal.CreateControl()
                                     Dim handle = marshal.Handle
                                     AddHandler Application.ThreadException, Sub(sender, e) Console.WriteLine(e.Exception)
                                     Application.Run()
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        WaitFor(Function() marshal IsNot Nothing AndAlso marshal.IsHandleCreated, "the UI thread")
        Return marshal
    End Function

    ''' <summary>Shows a form on the UI thread, as the program shows it, and waits until it is shown.</summary>
    Public Function Show(Of T As Form)(create As Func(Of T)) As T
        Dim form As T = Nothing
        ui.BeginInvoke(Sub()
                           form = create()
                           form.Show()
                       End Sub)
        WaitFor(Function() form IsNot Nothing AndAlso form.IsHandleCreated AndAlso form.Visible, "the form to show")
        Return form
    End Function

    Public Shared Function Find(Of T As Form)() As T
        Dim found As T = Nothing
        WaitFor(Function()
                    found = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                    Return found IsNot Nothing
                End Function, GetType(T).Name & " to open")
        Return found
    End Function

    Public Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException("Waited in vain for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function OnUi(Of R)(control As Control, fn As Func(Of R)) As R
        Return CType(control.Invoke(fn), R)
    End Function

    Public Shared Sub OnUi(control As Control, action As Action)
        control.Invoke(action)
    End Sub

    ''' <summary>
    ''' Clicks as a user does, once no prompt holds the form; the click's handler may wait on a prompt
    ''' of its own, so the test does not wait for it.
    ''' </summary>
    Public Shared Sub Click(button As Button)
        WaitFor(Function() OnUi(button, Function() button.CanSelect), button.Name & " to take a click")
        button.BeginInvoke(New Action(AddressOf button.PerformClick))
    End Sub

    Public Function Prompted(part As String) As Boolean
        SyncLock Prompts
            Return Prompts.Any(Function(p) p.Contains(part))
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        answering = False
        For Each f In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
            Try
                f.Invoke(New Action(AddressOf f.Close))
            Catch ex As InvalidOperationException
            End Try
        Next
        listener.Stop()
    End Sub
End Class
