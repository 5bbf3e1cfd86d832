Imports System.IO
Imports Xunit

''' <summary>The window's size in the settings ini (clsSettings, clsINIFile, the kernel32 stand-in).</summary>
Public Class SettingsTests

    Private Shared Function StartAndMeasure(ByVal Run As SweeperRun) As (Width As Integer, Height As Integer)
        Run.Start()
        Return SweeperRun.WindowSize(Run.WaitForWindow("Sweeper v"))
    End Function

    <Fact>
    Public Sub TheSizeComesFromTheIniAndAResizeIsSavedBackInPlace()
        Using Run As New SweeperRun()
            Dim Ini As String = Path.Combine(Run.Folder, "Autopatcher.ini")
            ' With no ini the window has the default 630 x 217; the frame is the window manager's.
            Dim Plain = StartAndMeasure(Run)
            Run.CloseWindow()

            ' Sections and keys match whatever their case.
            File.WriteAllText(Ini, "; kept" & vbCrLf & "[FORM]" & vbCrLf & "sweepformwidth = 800" & vbCrLf & "SweepFormHeight=300" & vbCrLf & "[Other]" & vbCrLf & "Key=1" & vbCrLf)
            Dim Restored = StartAndMeasure(Run)
            Assert.Equal((Plain.Width + 170, Plain.Height + 83), Restored)

            SweeperRun.Xdotool("windowsize " & Run.WaitForWindow("Sweeper v") & " " & (Restored.Width + 30) & " " & (Restored.Height + 20))
            Run.WaitUntil(Function() File.ReadAllText(Ini).Contains("SweepFormHeight=320"), "The resize was not saved.")
            Run.CloseWindow()
            Assert.Equal("; kept" & vbCrLf & "[FORM]" & vbCrLf & "SweepFormWidth=830" & vbCrLf & "SweepFormHeight=320" & vbCrLf & "[Other]" & vbCrLf & "Key=1" & vbCrLf, File.ReadAllText(Ini))
        End Using
    End Sub

    <Fact>
    Public Sub ANonNumericWidthKeepsTheDefaultBesideAShortFolderName()
        ' The ini's name gets its separator after a folder path of up to three characters too.
        Using Run As New SweeperRun("/sw")
            Dim Plain = StartAndMeasure(Run)
            Run.CloseWindow()

            File.WriteAllText(Path.Combine(Run.Folder, "Autopatcher.ini"), "[Form]" & vbCrLf & "SweepFormWidth=wide" & vbCrLf & "SweepFormHeight=300" & vbCrLf)
            Assert.Equal((Plain.Width, Plain.Height + 83), StartAndMeasure(Run))
            Run.CloseWindow()
        End Using
    End Sub

End Class
