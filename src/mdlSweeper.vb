''' <summary>
''' Runs one sweep of the application folder. OldSubMain first refuses to work when PrevInstance
''' finds another copy running. It then prepares the temp folder through initFolder, requires
''' bin\7za.exe, calls isReleaseOfficial and afterwards reads DelFiles and the error counters. Once
''' the user confirms, it deletes the listed files, trims empty folders under modules through the
''' recursive IsDirEmptyCheck, and logs the totals. The FLAG_ values from the command-line module
''' steer every step, and in quiet mode the form is hidden and closed at the end.
''' </summary>
Module mdlSweeper
    ''' <summary>
    ''' Layout of the Win32 INITCOMMONCONTROLSEX record: the structure size in bytes followed by the
    ''' control-class bits.
    ''' </summary>
    Private Structure tagInitCommonControlsEx
        Dim lngSize As Integer
        Dim lngICC As Integer
    End Structure
    ''' <summary>
    ''' Each early exit logs why it stopped; quiet mode closes frmSweep on every ending path except
    ''' an error caught below, where the form stays open.
    ''' </summary>
    Public Sub OldSubMain()

        ' Declared outside the Try so the error handler can report how far the delete loop got.
        Dim inList As Integer

        ' Another process with the same name makes this run do nothing beyond a log line; a quiet
        ' run then closes.
        If PrevInstance() Then
            ' Stops frmSweep's StartupTimer so it does not fire for this duplicate run.
            frmSweep.StartupTimer.Enabled = False

            logMessage("Sweeper is ALREADY running.")
            ' Without quiet mode the form stays open to show the message.
            If FLAG_Quiet Then frmSweep.Close()
        Else
            Try

106:            initFolder()

112:            If FLAG_Testing Then
                    logMessage("")
                    logMessage("TEST MODE")
                    logMessage("")
                End If
114:            If FLAG_Quiet Then
                    logMessage("")
                    logMessage("Running Silent")
                    logMessage("")
                    ' Hidden because quiet mode runs without the window; logMessage also stops
                    ' writing to it.
                    frmSweep.Visible = False
116:
                End If

                ' Returns before the checks and the stats, closing the form first in quiet mode.
                If Not Scripting.FSO.FileExists(My.Application.Info.DirectoryPath & "\bin\7za.exe") Then
                    logMessage(" !! Can NOT find 7za.exe at: " & My.Application.Info.DirectoryPath & "\bin\7za.exe")
                    logMessage(" !! Please look into it.")
                    If FLAG_Quiet Then frmSweep.Close()
                    Exit Sub
                End If
                '*************************
                'Release As Official Call 
                '*************************
                Dim CheckMe As String = My.Application.Info.DirectoryPath & "\modules"
                Dim CheckMe2 As String = My.Application.Info.DirectoryPath & "\Custom Modules"
                ' Either folder lets the checks run, but the trim below looks only at modules, so
                ' a tree with just Custom Modules logs the missing-folder message from there.
                If Scripting.FSO.FolderExists(CheckMe) Or Scripting.FSO.FolderExists(CheckMe2) Then


                    ' Reused for several results: the value from isReleaseOfficial is replaced in
                    ' every branch below before it is tested, and later receives the trim result.
                    Dim bOfficial As Boolean

                    '*******************************
                    'Check Release For Integrity
                    '*******************************
120:                bOfficial = isReleaseOfficial()

                    '**************************
                    'Trigger Delete Operation 
                    '**************************
122:                If DelFiles.Count > 0 Then

                        Dim Response As MsgBoxResult

124:                    If Not FLAG_Quiet Then
125:                        If Not FLAG_Testing Then
126:                            Response = MsgBox("Are You Sure You Want To Delete Files?", MsgBoxStyle.YesNo, "DELETE")

128:                            If Response = MsgBoxResult.Yes Then
                                    ' Files are deleted only when the window is shown, test
                                    ' mode is off and the user answers Yes. Quiet and test runs
                                    ' skip the loop entirely.
                                    bOfficial = True
                                Else
                                    bOfficial = False
                                End If
                            Else
                                bOfficial = False
                            End If
                        Else
                            bOfficial = False

                        End If

                        If bOfficial = True Then

                            Dim FileName As String

                            Dim FilesToDelete As Integer

                            Dim sDir As String

                            sDir = My.Application.Info.DirectoryPath

129:                        FilesToDelete = DelFiles.Count

130:                        For inList = 1 To FilesToDelete
131:                            FileName = DelFiles.Item(inList).ToString()

132:                            TempFile = Scripting.FSO.GetFile(FileName)
133:                            TempFolder = TempFile.ParentFolder

134:                            If FLAG_Testing Then
                                    logMessage("-TEST- Deleting File: " & TempFile.Name)
                                Else
                                    ' Items are read at positions 1 through Count. A delete that
                                    ' throws goes to the handler below, ending the run before the
                                    ' remaining files, the trim and the stats.
                                    logMessage("Deleting File: " & TempFile.Name)
136:                                Scripting.FSO.DeleteFile(TempFile.Path)
                                End If
                            Next

                        End If
                    End If

138:                If Not FLAG_NoTrim Then
                        '*******************************
                        'Terminate Empty Directories
                        '*******************************
                        logMessage("Performing Empty Dir Check...")

                        CheckMe = My.Application.Info.DirectoryPath & "\modules"

                        If Scripting.FSO.FolderExists(CheckMe) Then

                            ' IsDirEmptyCheck removes empty folders below modules but never
                            ' modules itself, since only a folder's children are deleted by its
                            ' call.
                            bOfficial = IsDirEmptyCheck(Scripting.FSO.GetFolder(CheckMe))

                        Else
                            logMessage("It Seems You Are Missing A Modules Directory.")
                        End If
                    Else
                        logMessage("Skipping Empty Dir Trim")
                    End If
                Else
                    ' Reached when neither modules nor Custom Modules exists; no check, delete or
                    ' trim runs, but the stats below are still logged.
                    logMessage("It Seems You Are Missing A Modules Directory.")
                    logMessage("Please Try Again When You Have Downloaded Something.")
                End If
                logMessage("Done")
                logMessage("")

                ' The stats block appears only when at least one error kind was flagged; FileCount
                ' is logged either way.
                If ExtraFiles Or MissingFiles Or SizeMissMatch Or MD5MissMatch Then
                    logMessage("Error Stats:")

                    logMessage("Extra Files: " & ExtraFilesCount)
                    logMessage("Missing Files: " & MissingFilesCount)
                    logMessage("Size Missmatch: " & SizeMissMatchCount)
                    logMessage("MD5 Missmatch: " & MD5MissMatchCount)
                Else
                    logMessage("No Errors To Report")
                End If
                logMessage("")
                logMessage("Files Scanned: " & FileCount)
                logMessage("")
139:            If FLAG_Quiet Then
140:                frmSweep.Close()
142:
                End If

            Catch ex As Exception
                ' Erl gives the last labelled line reached, for example 136 when a delete failed.
                ' The message box appears even in quiet mode, and the form is not closed on this
                ' path.
                MessageBox.Show(ex.Message & vbCrLf & "In prjSweeper.SubMain At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                logMessage(" Error: " & ex.Message & " In prjSweeper.SubMain At Line " & Erl())
                ' inList is the position reached in the delete loop when the error happened; outside
                ' the loop it names no file.
                logMessage(" On File: " & inList & " Of " & DelFiles.Count)
                If inList >= 1 And inList <= DelFiles.Count Then logMessage(" File Name: " & DelFiles.Item(inList).ToString())
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Locates the application folder and the folder returned by GetSpecialFolder(0), creates
    ''' #AutoPatcher_Temp# under the path of that folder's drive when absent, and keeps all three in
    ''' FSOAPDir, FSOWindows and FSOTemp.
    ''' </summary>
    Function initFolder() As Boolean

        initFolder = False

        Try

            Dim FSO As New Scripting.FileSystemObject

104:        FSOAPDir = FSO.GetFolder(My.Application.Info.DirectoryPath)

106:        FSOWindows = Scripting.FSO.GetSpecialFolder(0)

108:        If Not Scripting.FSO.FolderExists(FSOWindows.Drive.Path & "\#AutoPatcher_Temp#") Then

110:            Scripting.FSO.CreateFolder(FSOWindows.Drive.Path & "\#AutoPatcher_Temp#")

            End If

112:        FSOTemp = Scripting.FSO.GetFolder(FSOWindows.Drive.Path & "\#AutoPatcher_Temp#")

        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & "in initFolders At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logMessage(ex.Message & "In prjSweeper.initFolders At Line " & Erl())
            ' The form is closed here, but OldSubMain carries on with its remaining steps after
            ' this returns.
            frmSweep.Close()
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive equality: "ABC" and "abc" give True because StrComp returns 0 under text
    ''' comparison.
    ''' </summary>
    Function strEquals(ByVal inStr1 As String, ByVal inStr2 As String) As Boolean
        'This is identical to VB StrComp

        strEquals = (StrComp(inStr1, inStr2, vbTextCompare) = 0)

    End Function


    ''' <summary>
    ''' Post-order walk: each subfolder is checked first, and a child reported empty is deleted
    ''' before this folder is judged; the folder itself is left for its caller. Example: under
    ''' modules, a holds only b and b is empty; the call on a deletes b, re-reads a, finds it empty
    ''' and returns True, so the call on modules deletes a. In test mode nothing is deleted, so a
    ''' still holds b and is not reported; only the deepest empty folders appear in the test log.
    ''' </summary>
    Function IsDirEmptyCheck(CheckMe As Scripting.Folder) As Boolean

        Dim ThisFolder As Scripting.Folder
        Dim subFolder As String
        Dim TempLen As Integer
        Dim index As Integer


        IsDirEmptyCheck = True

        Try
100:        TempLen = Len(My.Application.Info.DirectoryPath) + 1

            For index = 0 To CheckMe.Folder_Count - 1
                subFolder = CheckMe.SubFolders(index)

                ThisFolder = New Scripting.Folder(subFolder)

104:            If IsDirEmptyCheck(ThisFolder) Then 'this should go through each directory looking for empty ones and then deleting them if found.

107:                subFolder = ThisFolder.Path
108:                subFolder = ".." & Mid(subFolder, TempLen, Len(subFolder) - TempLen + 1)


                    ' subFolder now holds the path relative to the application folder. Example:
                    ' with C:\App (6 characters) TempLen is 7, so C:\App\modules\x gives
                    ' "\modules\x" and the log shows "..\modules\x".
                    If FLAG_Testing Then
109:                    logMessage("-TEST- Empty Dir Trim: " & subFolder)
                    Else

110:                    logMessage("Empty Dir Trim: " & subFolder)

111:                    Scripting.FSO.DeleteFolder(ThisFolder.Path, False)
                    End If

                End If
            Next index


        ' Read again: the counts above were taken before the empty children were trimmed.
        CheckMe = New Scripting.Folder(CheckMe.Path)
112:        If CheckMe.File_Count = 0 And CheckMe.Folder_Count = 0 Then
114:            IsDirEmptyCheck = True
            Else
116:            IsDirEmptyCheck = False 'if its not empty, we havent trimmed it!
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & "in Sweeper.IsDirEmptyCheck At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' CheckMe may already be the re-read copy here, with the same path.
            logMessage(ex.Message & " in Sweeper.IsDirEmptyCheck At Line " & Erl() & ". Dir: " & CheckMe.Path)
            ' A folder that could not be checked is not reported empty, so it is not deleted.
            IsDirEmptyCheck = False
        End Try
    End Function

    ''' <summary>
    ''' Pins the string long enough to read its address, prints the address to the console and
    ''' returns it.
    ''' </summary>
    Function StrPtr(ByRef TheString As String) As IntPtr
        Dim hObj As System.Runtime.InteropServices.GCHandle
        Dim ret As IntPtr
        hObj = System.Runtime.InteropServices.GCHandle.Alloc(TheString, System.Runtime.InteropServices.GCHandleType.Pinned)
        ret = hObj.AddrOfPinnedObject
        Console.WriteLine(ret.ToString)
        StrPtr = ret
        hObj.Free()
    End Function

    ''' <summary>
    ''' The process list includes this process, so more than one entry means another copy runs.
    ''' Example: two copies give an array of 2, UBound 1, and True.
    ''' </summary>
    Function PrevInstance() As Boolean
        Dim instanceCount As Object

        instanceCount = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)
        ' Mono names every other process after its runtime (mono-sgen), not after the exe, so on
        ' such a host the runtime's processes whose command line names this exe are counted.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Dim Current As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
            ' Other processes are matched by the exe's file name without extension and kept only
            ' if their command line names this exe; the current process is appended so the UBound
            ' test below counts it once, as on Windows.
            instanceCount = System.Diagnostics.Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(Current.MainModule.FileName)) _
                .Where(Function(p) p.Id <> Current.Id AndAlso RunsThisExe(p.Id)).Concat({Current}).ToArray()
        End If

        If UBound(instanceCount) > 0 Then
            PrevInstance = True
            Exit Function
        End If

        Return False
    End Function

    ''' <summary>
    ''' /proc/&lt;id&gt;/cmdline holds the arguments separated by NUL characters; the process
    ''' matches when any argument's file name equals this executable's. Only IOException is handled
    ''' here; other exceptions reach the caller.
    ''' </summary>
    Private Function RunsThisExe(ByVal ProcessId As Integer) As Boolean
        Try
            Return Split(IO.File.ReadAllText("/proc/" & ProcessId & "/cmdline"), vbNullChar) _
                .Any(Function(Arg) IO.Path.GetFileName(Arg) = IO.Path.GetFileName(Application.ExecutablePath))
        Catch ex As IO.IOException
            ' The process ended while it was looked at.
            Return False
        End Try
    End Function


End Module
