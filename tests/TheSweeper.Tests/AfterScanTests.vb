Imports System.IO
Imports Xunit

''' <summary>After the scan (OldSubMain, IsDirEmptyCheck, frmSweep closing): delete, trim, close.</summary>
Public Class AfterScanTests

    ''' <summary>Two listed files, an extra file in modules and in translations, and the empty chain modules/e1/e2.</summary>
    Private Shared Sub LayOutRelease(ByVal Run As SweeperRun)
        ' a.txt and k.txt are the two files the manifest lists. extra.txt and extra.lng are listed
        ' nowhere, so the scan takes them as extra files.
        Run.Place("modules/m1/a.txt", "alpha")
        Run.Place("modules/keep/k.txt", "kept")
        Run.Place("modules/m1/extra.txt", "extra")
        Run.Place("translations/extra.lng", "extra")
        ' The chain holds no file, so a trim must remove e2 before e1 can count as empty.
        Directory.CreateDirectory(Path.Combine(Run.Folder, "modules/e1/e2"))
        ' Entry reads each file as it is now, so both listed files pass the size and MD5 checks.
        WriteManifest(Run, "pack.RTI", "Pack", Entry(Run, "modules\m1\a.txt"), Entry(Run, "modules\keep\k.txt"))
    End Sub

    Private Shared Function Contents(ByVal Run As SweeperRun) As String()
        ' Paths are made relative to the release folder and kept only under modules or
        ' translations, which drops the copied program files, manifest and log. The ordinal sort
        ' keeps the order independent of culture.
        Return Directory.GetFileSystemEntries(Run.Folder, "*", SearchOption.AllDirectories) _
            .Select(Function(Entry) Path.GetRelativePath(Run.Folder, Entry)) _
            .Where(Function(Entry) Entry.StartsWith("modules") Or Entry.StartsWith("translations")) _
            .OrderBy(Function(Entry) Entry, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub YesDeletesTheExtraFilesAndTheEmptyFoldersGoBottomUp()
        Using Run As New SweeperRun()
            LayOutRelease(Run)
            Run.Start()
            ' Return presses the focused button of the DELETE prompt, which by this test's name is
            ' Yes.
            Run.PressKeys(Run.WaitForWindow("DELETE"), "Return")
            Dim Log As String = Run.WaitForLog("Files Scanned:")

            Assert.Contains("Deleting File: extra.lng", Log)
            Assert.Contains("Deleting File: extra.txt", Log)
            ' Path.Combine gives the host's separator. e2 is logged right before e1, then Done,
            ' which shows the trim goes from the deepest folder up.
            Assert.Contains("Empty Dir Trim: " & Path.Combine("..", "modules", "e1", "e2") & vbLf & "Empty Dir Trim: " & Path.Combine("..", "modules", "e1") & vbLf & "Done", Log)
            ' translations stays although removing extra.lng left it empty, while the whole e1
            ' chain is gone.
            Assert.Equal({"modules", "modules/keep", "modules/keep/k.txt", "modules/m1", "modules/m1/a.txt", "translations"}, Contents(Run))
            Run.CloseWindow()
        End Using
    End Sub

    <Fact>
    Public Sub NoKeepsTheExtraFiles()
        Using Run As New SweeperRun()
            LayOutRelease(Run)
            Run.Start()
            ' Tab moves the focus to the second button, by this test's name No, before Return
            ' presses it.
            Run.PressKeys(Run.WaitForWindow("DELETE"), "Tab Return")
            Dim Log As String = Run.WaitForLog("Files Scanned:")

            Assert.DoesNotContain("Deleting File", Log)
            Assert.True(File.Exists(Path.Combine(Run.Folder, "modules/m1/extra.txt")))
            Assert.True(File.Exists(Path.Combine(Run.Folder, "translations/extra.lng")))
            Run.CloseWindow()
        End Using
    End Sub

    <Fact>
    Public Sub TestModeAsksNothingAndOnlyLogsTheTrim()
        Using Run As New SweeperRun()
            LayOutRelease(Run)
            Dim Before As String() = Contents(Run)
            Run.Start("/test")
            Dim Log As String = Run.WaitForLog("Files Scanned:")

            ' The search is not limited to this run's process, so an empty result means no visible
            ' window titled DELETE exists at all.
            Assert.Equal("", SweeperRun.Xdotool("search --onlyvisible --name ""^DELETE"""))
            ' Only e2 is logged because test mode removes nothing, so e1 still holds e2 and is
            ' never found empty.
            Assert.Contains("-TEST- Empty Dir Trim: " & Path.Combine("..", "modules", "e1", "e2") & vbLf & "Done", Log)
            Assert.Equal(Before, Contents(Run))
            Run.CloseWindow()
        End Using
    End Sub

    <Fact>
    Public Sub AQuietRunWithNoTrimEndsByItselfAndKeepsTheEmptyFolders()
        Using Run As New SweeperRun()
            LayOutRelease(Run)
            ' /quiet lets the program end without its window being closed, so WaitForExit takes
            ' the place of CloseWindow.
            Run.Start("/quiet", "/no_trim")
            Dim Log As String = Run.WaitForExit()

            Assert.Contains("Skipping Empty Dir Trim", Log)
            Assert.DoesNotContain("Empty Dir Trim:", Log)
            Assert.True(Directory.Exists(Path.Combine(Run.Folder, "modules/e1/e2")))
            Assert.Matches("\nSweeper Finsihed At [^\n]+\n$", Log)
            Assert.False(Directory.Exists(Path.Combine(Run.TempDir, "#AutoPatcher_Temp#")))
        End Using
    End Sub

    <Fact>
    Public Sub ASecondSweeperScansNothing()
        Using First As New SweeperRun(), Second As New SweeperRun()
            LayOutRelease(First)
            LayOutRelease(Second)
            ' The first run is not quiet, so its process is still alive when the second starts.
            ' Dispose ends it.
            First.Start("/test")
            First.WaitForLog("Files Scanned:")
            ' A quiet second run ends by itself.
            Second.Start("/quiet", "/test")
            Dim Log As String = Second.WaitForExit()

            Assert.Contains("Sweeper is ALREADY running.", Log)
            ' The second run does not reach the RTI search, yet it still ends normally and removes
            ' its own temp folder.
            Assert.DoesNotContain("Looking For RTI Files...", Log)
            Assert.Matches("\nSweeper Finsihed At [^\n]+\n$", Log)
            Assert.False(Directory.Exists(Path.Combine(Second.TempDir, "#AutoPatcher_Temp#")))
        End Using
    End Sub

End Class
