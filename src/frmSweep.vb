Option Explicit On

Imports System.Math 'Provides The Math Functions
Imports System.IO 'Provides Access To The Files On The System
Imports System.Text 'Provides Access To Stringbuilder & Other Things
Imports System.Security.Cryptography 'Provides Access to The Cypto functions

''' <summary>
''' Startup runs through the default form instance; the file check itself only begins from
''' StartupTimer after Load has finished.
''' </summary>
Public Class frmSweep
    Inherits System.Windows.Forms.Form

#Region "Program Initialisation: "

#Region "Form Object Declarations: "

  Dim IsInitializing As Boolean 'Windows Form Flag
  Dim AppSettings As clsSettings 'Load Global Settings Objects
  Dim Loading As Boolean = True 'Load Extended Splash Screen Flag

#End Region

#Region "Main Program Loop: "

  <STAThread()> _
  Public Shared Sub Main()

    Application.Run(frmSweep)

  End Sub

#End Region

#End Region

#Region "Closure Events: "

  ''' <summary>
  ''' Errors here are shown but closing is never cancelled, because e.Cancel is not set.
  ''' </summary>
  Private Sub frmSweep_FormClosing(ByVal sender As System.Object, _
                                   ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                                   Handles Me.FormClosing
    Try

        If LogVerboseLvl = Verbosity.Verbose Or LogVerboseLvl = Verbosity.DebugOnly Then
            logMessage("Performing Cleanup...", False)
        End If

        ' DeleteFolder raises an error for a folder that does not exist, hence the check; force
        ' True also removes read-only files inside. A run that never set up its folders (a second
        ' instance, or a close before the scan) has no temp folder.
        If FSOTemp IsNot Nothing AndAlso FSO.FolderExists(FSOTemp.Path) Then FSO.DeleteFolder(FSOTemp.Path, True)

        logMessage("Sweeper Finsihed At " & Now, False)

    Catch myE As Exception

        MessageBox.Show("Error Detected In frmSweep.Closing() At Line " & Erl() & ". Message: " & myE.Message, _
        "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Exit Sub
    End Try
  End Sub

#End Region

#Region "Form Events: "

  ''' <summary>
  ''' Loads the Form with settings.
  ''' </summary>
  ''' <param name="eventSender"></param>
  ''' <param name="eventArgs"></param>
  ''' <remarks></remarks>
  Private Sub frmSweep_Load(ByVal eventSender As System.Object, _
                            ByVal eventArgs As System.EventArgs) _
                            Handles MyBase.Load

    Try

    LogTB.Clear()

    'Start Logging
100:
    ' Logging starts first so every later step, including settings load, can write to the log next
    ' to the executable.
    initLogging(FSO.GetAbsolutePathName(My.Application.Info.DirectoryPath & "\Sweeper.log"))
    logMessage("Sweeper Has Started At " & Now, True)
    logMessage("Version: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision, False)
    logMessage("", False)
    logMessage("Starting Sweeper From: " & My.Application.Info.DirectoryPath, False)


    'Command Line Switches
    'Moved from Main()
102:
    initCommandlineArguments()

    'Start Object
104:
    AppSettings = New clsSettings


    'Version Title
106:
    Me.Text = "Sweeper v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
    ' While Loading is True the Resize handler returns at once, so restoring height and width does
    ' not save a half-applied size.
    Loading = True
108:
    AppSettings.LoadSettings()

110:
    Me.Height = AppSettings.FormHeight


112:
    Me.Width = AppSettings.FormWidth
    ' The log box keeps fixed margins inside the form, e.g. a 650 by 250 form gives a 614 by 177
    ' box.
    LogTB.Height = Me.Height - 73
    LogTB.Width = Me.Width - 36
    Loading = False

    Catch myE As Exception

    MessageBox.Show("Error Detected In frmSweep.Load() At Line " & Erl() & ". Message: " & myE.Message, _
    "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Try
End Sub

    Private Sub frmSweep_Resize(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Me.Resize
        If Loading Then Exit Sub

        Try
100:
        If IsInitializing Then Exit Sub
102:
        ' A minimized size is never saved, so the next run does not restore a collapsed window.
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
104:
        If Loading Then Exit Sub


        LogTB.Height = Me.Height - 73
        LogTB.Width = Me.Width - 36

106:
        AppSettings.FormHeight = Me.Height

108:
        AppSettings.FormWidth = Me.Width

112:
        ' Settings are saved on every resize event, so dragging the border writes them many times.
        AppSettings.SaveSettings()

        Catch myE As Exception

        MessageBox.Show("Error Detected In frmSweep.Resize() At Line " & Erl() & ". Message: " & myE.Message, _
        "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub

Private Sub StartupTimer_Tick(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) _
                              Handles StartupTimer.Tick

    ' Disabling first makes the 1500 ms tick run the scan only once, after the window has been
    ' shown.
    StartupTimer.Enabled = False

    'Try and run the main program the old way (VB6 Sub Main())

    If Not FLAG_Help Then
        If LogVerboseLvl = Verbosity.Verbose Or LogVerboseLvl = Verbosity.DebugOnly Then
          logMessage("Initialization Sucessfull. Starting Scan...", False)
        End If
        OldSubMain()
    Else
        logMessage("help called skipping everything else.", False)
    End If

End Sub

#End Region

End Class
