'------------------------------------------------------------------------------------------
'  STAND-IN for one member of the VB run-time library, Interaction.Shell, which Mono cannot
'  use to start a .bat file (FileNotFoundException). Being a module of this program, it is
'  found before Interaction.Shell by the unqualified call in executeCommand. On a non-Windows
'  host it runs the batch file through /bin/sh and returns the new process's id; on Windows it
'  hands the call on to the real Shell.
'------------------------------------------------------------------------------------------
Module mdlShellStandIn

    Public Function Shell(ByVal PathName As String, _
                          Optional ByVal Style As AppWinStyle = AppWinStyle.MinimizedFocus, _
                          Optional ByVal Wait As Boolean = False, _
                          Optional ByVal Timeout As Integer = -1) As Integer

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Return Interaction.Shell(PathName, Style, Wait, Timeout)
        End If

        ' /bin/sh does not read "\" as a separator, so the batch file's name is given with "/".
        Dim StartInfo As New ProcessStartInfo("/bin/sh", """" & PathName.Replace("\", "/") & """")
        StartInfo.UseShellExecute = False
        Dim BatchProcess As Process = Process.Start(StartInfo)

        ' As the real Shell does, a finished wait returns 0 and an unfinished one the process id.
        If Wait AndAlso BatchProcess.WaitForExit(Timeout) Then Return 0
        Return BatchProcess.Id

    End Function

End Module
