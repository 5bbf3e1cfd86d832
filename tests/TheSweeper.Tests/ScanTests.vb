Imports System.IO
Imports Xunit

''' <summary>The integrity scan (initFolder, isReleaseOfficial, checkFolderIntegrity) with /quiet /test.</summary>
Public Class ScanTests

    ''' <summary>
    ''' A release with a base pack that lists a.txt (right), b.txt (wrong size), c.txt (right size,
    ''' other content) and missing.txt; an addon pack whose d.txt has another MD5; and a pack whose
    ''' file is right. extra.txt and extra.lng are listed nowhere.
    ''' </summary>
    Private Shared Sub LayOutFaultyRelease(ByVal Run As SweeperRun)
        ' Every file gets content whose length sets the size the scan measures. For example,
        ' "bravo" is 5 bytes.
        Run.Place("modules/m1/a.txt", "alpha")
        Run.Place("modules/m1/b.txt", "bravo")
        Run.Place("modules/m1/c.txt", "charlie")
        Run.Place("modules/d.txt", "delta")
        Run.Place("translations/good.lng", "good")
        Run.Place("modules/m1/extra.txt", "extra")
        Run.Place("translations/extra.lng", "extra")
        ' b.txt is listed as 99 bytes against its real 5. c.txt has its real size but an all-"a"
        ' hash. missing.txt is not on disk, so its size and hash must be given.
        WriteManifest(Run, "base.RTI", "Base", Entry(Run, "modules\m1\a.txt"), Entry(Run, "modules\m1\b.txt", Size:=99),
                      Entry(Run, "modules\m1\c.txt", Hash:=New String("a"c, 32)), Entry(Run, "modules\missing.txt", Size:=1, Hash:=New String("b"c, 32)))
        ' The addon's title is UTF-8 read as ANSI, which decodeUTF8 mends: "Ã©" becomes "é". Its
        ' manifest ends without a line break.
        WriteManifest(Run, "addon.RTI", "ADDON: Extra Ã©", Entry(Run, "modules\d.txt", Hash:=New String("c"c, 32)).TrimEnd())
        ' good.lng is listed as it is, so this pack passes every check.
        WriteManifest(Run, "good.RTI", "Good", Entry(Run, "translations\good.lng"))
    End Sub

    <Fact>
    Public Sub ACleanReleaseHasNoErrorsAndAMissingFileIsCounted()
        Using Run As New SweeperRun()
            Run.Place("modules/m1/a.txt", "alpha")
            Run.Place("translations/de.lng", "deutsch")
            ' Thumbs.db and a Custom Modules folder are neither listed nor extra.
            Run.Place("modules/Thumbs.db", "thumbs")
            Run.Place("modules/Custom Modules/mine.txt", "mine")
            ' Only a.txt and de.lng are listed, and both match their files.
            WriteManifest(Run, "pack.RTI", "Pack", Entry(Run, "modules\m1\a.txt"), Entry(Run, "translations\de.lng"))
            ' A run that was stopped left the decrypted manifest of an older pack, with one more
            ' entry, in the temp folder; the new one replaces it whole.
            Directory.CreateDirectory(Path.Combine(Run.TempDir, "#AutoPatcher_Temp#"))
            File.WriteAllText(Path.Combine(Run.TempDir, "#AutoPatcher_Temp#", "pack.RTI"),
                              PlainManifest("Pack", Entry(Run, "modules\m1\a.txt"), Entry(Run, "translations\de.lng"), Entry(Run, "modules\old.txt")))
            ' /verbose makes the scan log what it finds.
            Run.Start("/quiet", "/test", "/verbose")
            Dim Log As String = Run.WaitForExit()

            Assert.Contains("Found RTI: pack.RTI", Log)
            Assert.DoesNotContain("UNOFFICIAL", Log)
            Assert.DoesNotContain("EXTRA FILE", Log)
            Assert.Contains("No Errors To Report", Log)
            ' The count is 2 and not 3: the old copy's modules\old.txt entry is gone, and
            ' Thumbs.db and Custom Modules are not counted.
            Assert.Contains("Files Scanned: 2", Log)
            ' The temp folder that held the decrypted manifests is removed when the run ends.
            Assert.False(Directory.Exists(Path.Combine(Run.TempDir, "#AutoPatcher_Temp#")))

            ' A missing listed file is counted without /verbose too.
            File.Delete(Path.Combine(Run.Folder, "translations/de.lng"))
            Run.Start("/quiet", "/test")
            Log = Run.WaitForExit()
            ' Without /verbose the stats block still appears once a file is missing, and it
            ' replaces the "No Errors" line.
            Assert.Contains("Error Stats:" & vbLf & "Extra Files: 0" & vbLf & "Missing Files: 1" & vbLf, Log)
            Assert.DoesNotContain("No Errors To Report", Log)
        End Using
    End Sub

    <Fact>
    Public Sub EveryMistakeIsLoggedAndEachFailingPackIsUnofficial()
        Using Run As New SweeperRun()
            LayOutFaultyRelease(Run)
            Run.Start("/quiet", "/test", "/verbose")
            Dim Log As String = Run.WaitForExit()

            ' The size that was found is 5, the length of "bravo".
            Assert.Contains("UNOFFICIAL SIZE: File 'modules\m1\b.txt' (RTI:'base.RTI')" & vbLf & "                 Expected: 99 Got 5", Log)
            ' The expected hash is shown upper-cased, although the manifest has it in lower case.
            Assert.Contains("UNOFFICIAL MD5 HASH: - File 'modules\m1\c.txt' (RTI:'base.RTI')" & vbLf & "                       Expected: " & New String("A"c, 32) & " Got BF779E0933A882808585D19455CD7937", Log)
            Assert.Contains("UNOFFICIAL MISSING: File 'modules\missing.txt' (RTI:'base.RTI')", Log)
            ' Ordinal: a culture comparison passes over a NUL after the expected hash.
            Assert.Contains("UNOFFICIAL MD5 HASH: - File 'modules\d.txt' (RTI:'addon.RTI')" & vbLf & "                       Expected: " & New String("C"c, 32) & " Got 63BCABF86A9A991864777C631C5B7617" & vbLf, Log, StringComparison.Ordinal)
            ' a.txt passes, so no message names it.
            Assert.DoesNotContain("m1\a.txt'", Log)
            ' Extra files are named relative to the program folder with a leading "..\" and
            ' backslashes.
            Assert.Contains("EXTRA FILE: '..\modules\m1\extra.txt", Log)
            Assert.Contains("EXTRA FILE: '..\translations\extra.lng", Log)
            ' The counts follow from the layout: 2 unlisted files, missing.txt, b.txt's size, and
            ' the hashes of c.txt and d.txt.
            Assert.Contains("Error Stats:" & vbLf & "Extra Files: 2" & vbLf & "Missing Files: 1" & vbLf & "Size Missmatch: 1" & vbLf & "MD5 Missmatch: 2", Log)
            Assert.Contains("The Script 'Base' Is In UnOfficial Status.", Log)
            ' The mended title is shown without its "ADDON: " prefix.
            Assert.Contains("The Script 'Extra é' Is In UnOfficial Status.", Log)
            Assert.DoesNotContain("The Script 'Good'", Log)
            ' 6 is the sum of the packs' entries: 4 in base, 1 in addon and 1 in good. missing.txt
            ' counts too, and the extra files do not.
            Assert.Contains("Files Scanned: 6", Log)
            ' /test deletes nothing.
            Assert.True(File.Exists(Path.Combine(Run.Folder, "modules/m1/extra.txt")))
        End Using
    End Sub

    <Theory>
    <InlineData("/skip_size", 0, 1)>
    <InlineData("/skip_md5", 1, 0)>
    <InlineData("/fast", 0, 0)>
    Public Sub SkipSwitchesSkipTheirChecks(ByVal Switch As String, ByVal SizeErrors As Integer, ByVal MD5Errors As Integer)
        Using Run As New SweeperRun()
            LayOutFaultyRelease(Run)
            ' With addon.RTI gone, only base.RTI's faults remain: b.txt's size and c.txt's hash.
            ' Each switch zeroes its own count, and /fast zeroes both.
            File.Delete(Path.Combine(Run.Folder, "addon.RTI"))
            Run.Start("/quiet", "/test", "/verbose", Switch)
            Dim Log As String = Run.WaitForExit()

            ' The missing file is reported whatever the switch.
            Assert.Contains("Missing Files: 1" & vbLf & "Size Missmatch: " & SizeErrors & vbLf & "MD5 Missmatch: " & MD5Errors, Log)
        End Using
    End Sub

    Private Shared Function Findings(ByVal Log As String) As String
        ' The log is cut from "Performing Checks..." up to but not including "Files Scanned:",
        ' which leaves out lines that differ between runs. If either text is absent, IndexOf gives
        ' -1 and Substring throws.
        Return Log.Substring(Log.IndexOf("Performing Checks..."), Log.IndexOf("Files Scanned:") - Log.IndexOf("Performing Checks..."))
    End Function

    <Fact>
    Public Sub APackedManifestGivesTheSameFindingsAsThePlainOne()
        Using Run As New SweeperRun()
            LayOutFaultyRelease(Run)
            File.Delete(Path.Combine(Run.Folder, "addon.RTI"))
            ' Only base.RTI is left, so the plain and packed runs check the same entries.
            File.Delete(Path.Combine(Run.Folder, "good.RTI"))
            Run.Start("/quiet", "/test", "/verbose")
            Dim Plain As String = Findings(Run.WaitForExit())

            ' 7za packs base.RTI into base.RTIZ in the release folder. Its output is read to the
            ' end before waiting, so a full pipe cannot stall it.
            Using Packer As Process = Process.Start(New ProcessStartInfo("7za", "a -bd base.RTIZ base.RTI") With {.WorkingDirectory = Run.Folder, .RedirectStandardOutput = True})
                Packer.StandardOutput.ReadToEnd()
                Packer.WaitForExit()
            End Using
            ' Without the plain file, only the packed one can be found.
            File.Delete(Path.Combine(Run.Folder, "base.RTI"))
            Run.Start("/test", "/verbose")
            Dim Log As String = Run.WaitForLog("Files Scanned:")

            ' The archive is extracted first and then found under its own name.
            Assert.Contains("Extracting RTI: base.RTIZ" & vbLf & "Found RTI: base.RTIZ", Log)
            ' The findings match the plain run's except for the file name in each message.
            Assert.Equal(Plain.Replace("(RTI:'base.RTI')", "(RTI:'base.RTIZ')"), Findings(Log))
            Dim TempFolder As String = Path.Combine(Run.TempDir, "#AutoPatcher_Temp#")
            ' This check runs while the window is still open, before the temp folder is removed.
            Assert.Empty(Directory.GetFiles(TempFolder, "*.bat"))
            Assert.Matches("\nSweeper Finsihed At [^\n]+\n$", Run.CloseWindow())
            Assert.False(Directory.Exists(TempFolder))
        End Using
    End Sub

    <Fact>
    Public Sub TheScanStopsWithoutSevenZipOrAModulesFolder()
        Using Run As New SweeperRun()
            ' The manifest has no entries, and no modules folder exists yet.
            WriteManifest(Run, "pack.RTI", "Pack")
            Run.Start("/quiet", "/test")
            Dim Log As String = Run.WaitForExit()
            Assert.Contains("It Seems You Are Missing A Modules Directory." & vbLf & "Please Try Again When You Have Downloaded Something.", Log)
            ' The run stops before the search for manifests.
            Assert.DoesNotContain("Looking For RTI Files...", Log)

            Run.Place("modules/a.txt", "alpha")
            ' bin/7za.exe comes from the copied program folder, so deleting it affects only this
            ' run.
            File.Delete(Path.Combine(Run.Folder, "bin/7za.exe"))
            ' Without 7za.exe the scan stops, and a quiet run still ends by itself.
            Run.Start("/quiet", "/test")
            Log = Run.WaitForExit()
            ' The path is written with backslashes after the release folder.
            Assert.Contains(" !! Can NOT find 7za.exe at: " & Run.Folder & "\bin\7za.exe", Log)
            Assert.DoesNotContain("Looking For RTI Files...", Log)
        End Using
    End Sub

    <Fact>
    Public Sub AManifestWhoseDecryptedCopyCannotBeWrittenIsReportedAsFailed()
        Using Run As New SweeperRun()
            Run.Place("modules/a.txt", "alpha")
            WriteManifest(Run, "pack.RTI", "Pack", Entry(Run, "modules\a.txt"))
            ' A folder stands where the decrypted copy goes.
            Directory.CreateDirectory(Path.Combine(Run.TempDir, "#AutoPatcher_Temp#", "pack.RTI"))
            Run.Start("/quiet", "/test")
            ' Each error box is answered with OK until the scan is over.
            Run.WaitUntil(Function()
                              ' The search covers every visible window whose title starts with
                              ' "Application Error", not only this run's windows.
                              Dim Box As String = SweeperRun.Xdotool("search --onlyvisible --name ""^Application Error""").Trim()
                              ' Several ids can come back, one per line. The last one gets the
                              ' key.
                              If Box <> "" Then Run.PressKeys(Box.Split(CChar(vbLf)).Last(), "Return")
                              Return Run.Log().Contains("Files Scanned:")
                          End Function, "The scan did not end.")
            Dim Log As String = Run.WaitForExit()

            ' The failure is logged between finding the file and the end of the search, so no
            ' entry of the pack is read.
            Assert.Contains("Found RTI: pack.RTI" & vbLf & "Failed To Decrypt RTI File: " & Path.Combine(Run.Folder, "pack.RTI") & vbLf & "Done Looking For RTI Files.", Log)
            ' With the pack unread, nothing is scanned.
            Assert.Contains("Files Scanned: 0", Log)
        End Using
    End Sub

End Class
