' Writes each log message to a text file, echoes it into frmSweep's LogTB box unless FLAG_Quiet is
' set, and appends it to logString. initLogging opens the file and falls back to c:\Sweeper.log
' when the first path fails; if both fail, logFile stays Nothing and logMessage skips the file.
' Messages logged before initLogging reach only the box and logString.
Imports System.IO
Module mdlLogging


    Private logFile As StreamWriter 'open a text file
    ''' <summary>
    ''' Collects every message with a trailing CRLF, quiet or not; a failure in initLogging replaces
    ''' its contents with the error text.
    ''' </summary>
    Public logString As String
    Const SBBOTTOM = 7

    ''' <summary>
    ''' Win32 WM_VSCROLL message; with SB_BOTTOM above, it scrolls a window to its end when sent
    ''' through SendMessage.
    ''' </summary>
    Const WMVSCROLL = &H115

    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Short, ByVal lParam As String) As Integer

    ''' <summary>
    ''' ByRef: on fallback the caller's variable is changed to the path actually used. The False
    ''' argument overwrites any existing file.
    ''' </summary>
    Sub initLogging(ByRef whichFile As String)

        Try
100:        logFile = New StreamWriter(whichFile, False)
        Catch ex As IOException
            logString = "Application Error: " & ex.Message

            frmSweep.LogTB.AppendText(vbCrLf & logString)
            frmSweep.LogTB.AppendText(vbCrLf & "The log file is locked and AutoPatcher cannot write to it! Will try a different way.")
        Catch ex As Exception
            logString = "Application Error: " & ex.Message

            frmSweep.LogTB.AppendText(vbCrLf & logString)
        End Try

        Try
110:        If logFile Is Nothing Then
                logFile = New StreamWriter("c:\Sweeper.log", False)
                whichFile = "c:\Sweeper.log"
                frmSweep.LogTB.AppendText(vbCrLf & "c:\sweeper.log Created.")
            End If
            ' AutoFlush writes each line out at once, so the file holds everything logged so far
            ' if the process stops.
            If Not logFile Is Nothing Then
                logFile.AutoFlush = True
            End If
        Catch ex As Exception
            frmSweep.LogTB.AppendText(vbCrLf & "The log file is still locked!!! AutoPatcher will continue without a log file.")
        End Try

    End Sub

    ''' <summary>
    ''' FirstLine leaves out the leading line break so the first entry does not start with an empty
    ''' line.
    ''' </summary>
    Sub logMessage(ByRef what As String, Optional ByVal FirstLine As Boolean = False)

        Try
100:        If Not logFile Is Nothing Then
                logFile.WriteLine(what)
            End If
            If Not FLAG_Quiet Then
                If Not FirstLine Then
                    frmSweep.LogTB.AppendText(vbCrLf & what)
                Else
                    frmSweep.LogTB.AppendText(what)
                End If
            End If

108:        logString = logString & what & vbCrLf

        Catch ex As IOException
            ' A failed file write lands here before the box and logString are updated; the error
            ' is shown even in quiet mode.
            frmSweep.LogTB.AppendText(vbCrLf & "Application Error: " & ex.Message)
        Catch ex As Exception
            ' Other errors go only to the file, when one is open.
            If Not logFile Is Nothing Then
                logFile.WriteLine("Application Error: " & ex.Message)
            End If
        End Try
    End Sub

End Module
