Imports System.Diagnostics

''' <summary>
''' Exit and Save end the program's process, so these start SQLServerJobs.exe from its folder as a
''' user does, with its user settings in a folder of their own, and click it through xdotool.
''' </summary>
Public Class ProcessTests

    ''' <summary>
    ''' Reads all of standard output before waiting for exit, so xdotool cannot block on a full
    ''' pipe; returns the output trimmed.
    ''' </summary>
    Private Shared Function Xdotool(arguments As String) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Clicks at a point of Main's designer layout, which Mono scales to its font.</summary>
    Private Shared Sub ClickAt(window As String, x As Integer, y As Integer, Optional clicks As Integer = 1)
        ' Parses the KEY=VALUE lines of the shell geometry output into a dictionary, of which only
        ' WIDTH and HEIGHT are used.
        Dim size = Xdotool("getwindowgeometry --shell " & window).Split(ControlChars.Lf).Select(Function(l) l.Split("="c)).ToDictionary(Function(p) p(0), Function(p) CInt(p(1)))
        ' Scales a point on the 837 by 645 designer layout to the real window with integer
        ' division; at width 1004, x 788 becomes 788*1004\837 = 945.
        Xdotool("mousemove --window " & window & " " & x * size("WIDTH") \ 837 & " " & y * size("HEIGHT") \ 645 & " click --repeat " & clicks & " 1")
    End Sub

    Private Shared Function Launch(settings As String, ByRef window As String) As Process
        Dim info As New ProcessStartInfo("mono", "SQLServerJobs.exe") With {.UseShellExecute = False, .WorkingDirectory = Harness.Folder}
        ' Points XDG_DATA_HOME at the given folder, so each launch keeps its user settings apart
        ' from the others.
        info.EnvironmentVariables("XDG_DATA_HOME") = settings
        Dim program = Process.Start(info)
        ' Waits until a visible window whose title starts with the program's title appears, and
        ' keeps the first window id found.
        window = Xdotool("search --sync --onlyvisible --name ""^ZENNOLIN SQL Server Job Control v""").Split(ControlChars.Lf)(0)
        Threading.Thread.Sleep(1500)
        Return program
    End Function

    Private Shared Function Copies() As Integer()
        Return Process.GetProcesses().Where(Function(p)
                                                Try
                                                    ' Matches by the command line in /proc, so it only
                                                    ' works on Linux; a process that cannot be read is
                                                    ' skipped.
                                                    Return IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("SQLServerJobs.exe")
                                                Catch ex As Exception
                                                    Return False
                                                End Try
                                            End Function).Select(Function(p) p.Id).ToArray()
    End Function

    <Fact>
    Public Sub ExitEndsTheProgram()
        Dim window As String = Nothing
        ' A fresh folder named with a new GUID means no earlier settings are loaded.
        Dim program = Launch(Path.Combine(Path.GetTempPath(), "exit-" & Guid.NewGuid().ToString()), window)
        ClickAt(window, 788, 621)
        Assert.True(program.WaitForExit(15000))
    End Sub

    <Fact>
    Public Sub SaveStoresTheServerAndStartsANewCopy()
        Using h As New Harness()
            Dim settings = Path.Combine(Path.GetTempPath(), "save-" & Guid.NewGuid().ToString())
            ' Snapshot of running copies taken before launch, so copies started later can be told
            ' apart.
            Dim window As String = Nothing, others = Copies()
            Dim program = Launch(settings, window)
            ClickAt(window, 100, 40, 2)
            Threading.Thread.Sleep(1000)
            ClickAt(window, 600, 40)
            Xdotool("type localhost," & h.Port)
            ClickAt(window, 762, 40)
            Assert.True(program.WaitForExit(15000))
            ' Single fails the test if no user.config, or more than one, was written under the
            ' folder.
            Dim saved = Directory.GetFiles(settings, "user.config", SearchOption.AllDirectories).Single()
            Assert.Contains("<value>localhost," & h.Port & "</value>", File.ReadAllText(saved))
            ' Copies running now but absent from the snapshot are the ones started since the
            ' launch.
            Dim restarted = Copies().Except(others).ToArray()
            Try
                Assert.NotEmpty(restarted)
                Xdotool("search --sync --onlyvisible --name ""^ZENNOLIN SQL Server Job Control v""")
            Finally
                ' Runs even when an assertion fails, so copies started during the test do not stay
                ' open.
                For Each id In restarted
                    Process.GetProcessById(id).Kill()
                Next
            End Try
        End Using
    End Sub
End Class
