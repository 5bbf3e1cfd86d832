Imports System.IO
Imports Xunit

''' <summary>Start, switches and help (frmSweep_Load, mdlCommandline, frmHelp).</summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTheVersionedWindowAndLogsTheStart()
        Using Run As New SweeperRun()
            ' The version is read from the copied program's assembly, so the test follows any
            ' rebuild.
            Dim Version As Version = Reflection.AssemblyName.GetAssemblyName(Path.Combine(Run.Folder, "TheSweeper.exe")).Version
            Run.Start()
            Dim Window As String = Run.WaitForWindow("Sweeper v")

            ' The title uses Major, Minor and Revision, and leaves out Build.
            Assert.Equal("Sweeper v" & Version.Major & "." & Version.Minor & "." & Version.Revision, SweeperRun.Xdotool("getwindowname " & Window).Trim())
            Dim Log As String = Run.WaitForLog("Starting Sweeper From: " & Run.Folder)
            ' Start deleted the previous log, so this is the start line of this run.
            Assert.StartsWith("Sweeper Has Started At ", Log)
            Assert.Contains("Version: " & Version.Major & "." & Version.Minor & "." & Version.Revision, Log)

            Assert.Matches("\nSweeper Finsihed At [^\n]+\n$", Run.CloseWindow())
            ' Closing the window also removes the temp folder.
            Assert.False(Directory.Exists(Path.Combine(Run.TempDir, "#AutoPatcher_Temp#")))
        End Using
    End Sub

    <Fact>
    Public Sub SwitchesComeFromTheArgumentsFileFirstThenTheCommandLine()
        Using Run As New SweeperRun()
            ' Lines may end in CR LF or in LF alone.
            Run.Place("arguments", "/verbose" & vbCrLf & "nosuchswitch" & vbLf & "/no_trim")
            Run.Start("/quiet", "/test")
            Dim Log As String = Run.WaitForExit()

            Assert.Contains("Detected (arguments) file. Reading...", Log)
            ' The file's switches come before the command line's. The slashes are dropped, the
            ' unknown line is kept as it stands, and the text between quiet and test holds two
            ' spaces.
            Assert.Contains("Sweeper is running with the following arguments: verbose nosuchswitch no_trim quiet  test", Log)
            Assert.Contains("Running Silent", Log)
            Assert.Contains("TEST MODE", Log)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutVerboseTheArgumentsAreNotLogged()
        Using Run As New SweeperRun()
            ' /quiet alone sets neither /verbose nor /test.
            Run.Start("/quiet")
            Dim Log As String = Run.WaitForExit()

            Assert.Contains("Parsing Detected Commandline Arguments...", Log)
            Assert.DoesNotContain("Sweeper is running with the following arguments", Log)
            Assert.DoesNotContain("TEST MODE", Log)
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensTheHelpDialogAndLogsTheListWhenItCloses()
        Using Run As New SweeperRun()
            Run.Start("/?")
            Dim Help As String = Run.WaitForWindow("Sweeper Help")
            ' The list is not logged while the dialog is open.
            Assert.DoesNotContain("The following commandline arguments are available:", Run.Log())

            Run.PressKeys(Help, "Return")
            ' Once the dialog closes, the program ends by itself.
            Dim Log As String = Run.WaitForExit()

            Assert.Contains("The following commandline arguments are available:", Log)
            Assert.Contains("/no_trim" & vbTab & "Will NOT Trim Empty Directories.", Log)
            ' A run with /? never starts the scan.
            Assert.DoesNotContain("Looking For RTI Files...", Log)
        End Using
    End Sub

End Class
