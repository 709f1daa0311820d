' STAND-IN for Visual Basic's Shell, a member of Mono's run-time library that is seen to fail here:
' Mono's Shell looks for a bare file name only on the search path, not in the current directory as
' Windows does, so Save's restart by the bare name SQLServerJobs.exe failed with "File not found".
Friend Module ShellStandIn
    Friend Function Shell(PathName As String, Optional Style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional Wait As Boolean = False, Optional Timeout As Integer = -1) As Integer
        Return Interaction.Shell(IO.Path.GetFullPath(PathName), Style, Wait, Timeout)
    End Function
End Module
