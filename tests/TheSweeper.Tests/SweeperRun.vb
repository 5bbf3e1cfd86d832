Imports System.IO
Imports Xunit

' Runs share the temp folder's name and PrevInstance sees every TheSweeper, so one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh copy of the built program folder (the release folder that a run checks), and a run of
''' TheSweeper in it, started as a user starts it: mono with MONO_IOMAP=all on the Xvfb display.
''' Its own TMPDIR keeps the temp folder that the program makes apart from other runs.
''' </summary>
Public Class SweeperRun
    Implements IDisposable

    Public Shared ReadOnly AppFolder As String = FindAppFolder()
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "sweeper-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Folder As String = Path.Combine(Root, "release")
    Public ReadOnly TempDir As String = Path.Combine(Root, "tmp")
    Private Runner As Process

    ''' <param name="ReleaseFolder">The release folder, where it is not the run's own.</param>
    Public Sub New(Optional ByVal ReleaseFolder As String = Nothing)
        If ReleaseFolder IsNot Nothing Then Folder = ReleaseFolder
        Directory.CreateDirectory(TempDir)
        ' What a start in app/ itself left there (log, settings, switches) is not copied.
        For Each Source As String In Directory.GetFiles(AppFolder, "*", SearchOption.AllDirectories)
            If {"Sweeper.log", "Autopatcher.ini", "arguments"}.Contains(Path.GetFileName(Source)) Then Continue For
            Dim Target As String = Path.Combine(Folder, Path.GetRelativePath(AppFolder, Source))
            Directory.CreateDirectory(Path.GetDirectoryName(Target))
            File.Copy(Source, Target)
        Next
    End Sub

    Private Shared Function FindAppFolder() As String
        Dim Here As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(Here, "app", "TheSweeper.exe"))
            Here = Path.GetDirectoryName(Here)
            If Here Is Nothing Then Throw New FileNotFoundException("Build the program first: app/TheSweeper.exe")
        Loop
        Return Path.Combine(Here, "app")
    End Function

    ''' <summary>Writes a file under the release folder, its folders made as needed.</summary>
    Public Function Place(ByVal RelativePath As String, ByVal Content As String) As String
        Dim Target As String = Path.Combine(Folder, RelativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(Target))
        File.WriteAllText(Target, Content)
        Return Target
    End Function

    Public Sub Start(ByVal ParamArray Switches() As String)
        File.Delete(Path.Combine(Folder, "Sweeper.log"))
        Dim StartInfo As New ProcessStartInfo("mono", "TheSweeper.exe " & String.Join(" ", Switches))
        StartInfo.WorkingDirectory = Folder
        StartInfo.UseShellExecute = False
        StartInfo.RedirectStandardOutput = True
        StartInfo.Environment("MONO_IOMAP") = "all"
        StartInfo.Environment("TMPDIR") = TempDir
        Runner = Process.Start(StartInfo)
        Runner.BeginOutputReadLine()
    End Sub

    ''' <summary>Waits for the program to end by itself; past the time limit it is killed and the test fails.</summary>
    Public Function WaitForExit(Optional ByVal Seconds As Integer = 60) As String
        If Not Runner.WaitForExit(Seconds * 1000) Then
            Runner.Kill(True)
            Assert.Fail("TheSweeper did not end within " & Seconds & " s. Log:" & vbLf & Log())
        End If
        Return Log()
    End Function

    Public Function Log() As String
        Dim LogFile As String = Path.Combine(Folder, "Sweeper.log")
        If Not File.Exists(LogFile) Then Return ""
        Using Reader As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return Reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Checks until Done is true while the program runs; past the time limit, or once it has ended,
    ''' the run is killed and the test fails with What and the log.
    ''' </summary>
    Public Sub WaitUntil(ByVal Done As Func(Of Boolean), ByVal What As String, Optional ByVal Seconds As Integer = 60)
        Dim Limit As Date = Now.AddSeconds(Seconds)
        Do Until Done()
            If Now > Limit OrElse Runner.HasExited Then
                If Not Runner.HasExited Then Runner.Kill(True)
                Assert.Fail(What & " Log:" & vbLf & Log())
            End If
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public Function WaitForLog(ByVal Text As String) As String
        WaitUntil(Function() Log().Contains(Text), "The log never showed '" & Text & "'.")
        Return Log()
    End Function

    ''' <summary>The id of the program's visible window whose title starts with Title, waited for.</summary>
    Public Function WaitForWindow(ByVal Title As String) As String
        Dim Found As String = ""
        WaitUntil(Function()
                      Found = Xdotool("search --onlyvisible --pid " & Runner.Id & " --name ""^" & Title & """").Trim()
                      Return Found <> ""
                  End Function, "No window '" & Title & "' was shown.")
        Return Found.Split(CChar(vbLf)).Last()
    End Function

    ''' <summary>
    ''' Once the scan is over (before it the temp folder is not set yet), closes the window as a
    ''' user does (Alt+F4) and waits for the program to end; returns the log.
    ''' </summary>
    Public Function CloseWindow() As String
        WaitForLog("Files Scanned:")
        PressKeys(WaitForWindow("Sweeper v"), "alt+F4")
        Return WaitForExit()
    End Function

    ''' <summary>The window's inner width and height, as the X server has them.</summary>
    Public Shared Function WindowSize(ByVal Window As String) As (Width As Integer, Height As Integer)
        Dim Geometry() As String = Xdotool("getwindowgeometry " & Window).Split("Geometry: ")(1).Trim().Split("x"c)
        Return (CInt(Geometry(0)), CInt(Geometry(1)))
    End Function

    ''' <summary>Gives the window the keyboard, then types the keys, as a user would.</summary>
    Public Sub PressKeys(ByVal Window As String, ByVal Keys As String)
        Xdotool("windowactivate --sync " & Window)
        Threading.Thread.Sleep(300)
        Xdotool("key --delay 100 " & Keys)
    End Sub

    Public Shared Function Xdotool(ByVal Arguments As String) As String
        Dim StartInfo As New ProcessStartInfo("xdotool", Arguments)
        StartInfo.UseShellExecute = False
        StartInfo.RedirectStandardOutput = True
        StartInfo.RedirectStandardError = True
        Using Tool As Process = Process.Start(StartInfo)
            Dim Output As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            Return Output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Runner IsNot Nothing AndAlso Not Runner.HasExited Then Runner.Kill(True)
        Runner?.WaitForExit()
        Directory.Delete(Root, True)
        If Not Folder.StartsWith(Root) Then Directory.Delete(Folder, True)
    End Sub

End Class
