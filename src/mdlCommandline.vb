''' <summary>
''' Collects startup switches into one space-separated string and turns them into module-wide flags.
''' initCommandlineArguments first reads an optional "arguments" file beside the executable, then
''' appends the process command line, cut at each "/", into COMMANDLINE, and finally matches each
''' word of it, uppercased, against the known switches. The public flags and the logging level it
''' sets are read elsewhere: logMessage checks FLAG_Quiet, and OldSubMain checks the quiet, test and
''' no-trim flags. COMMANDLINE is never cleared here, so a second call would append the same words
''' again.
''' </summary>
Module mdlCommandline
#Region "Exit Codes"
    ''' <summary>
    ''' Turned on at the start of every parse; only the NOEXITCODES switch turns it off.
    ''' </summary>
    Public EXIT_CODES_ACTIVE As Boolean
#End Region
#Region "Commandline Arguments"
    ''' <summary>
    ''' Holds the words from both sources joined by single spaces; it starts as Nothing, which Len
    ''' treats as length 0, so the first word is stored without a leading space.
    ''' </summary>
    Public COMMANDLINE As String
    Public FLAG_Fast As Boolean
    Public FLAG_Skip_Md5 As Boolean
    Public FLAG_Skip_Size As Boolean
    ''' <summary>
    ''' Also stops logMessage from echoing into the form's log box, and makes OldSubMain hide the
    ''' form and close it when done.
    ''' </summary>
    Public FLAG_Quiet As Boolean
    ''' <summary>
    ''' Makes OldSubMain skip file deletion, and makes IsDirEmptyCheck only log the empty folders
    ''' instead of deleting them.
    ''' </summary>
    Public FLAG_Testing As Boolean
    ''' <summary>
    ''' Makes OldSubMain skip the empty-directory trim.
    ''' </summary>
    Public FLAG_NoTrim As Boolean
    Public FLAG_Help As Boolean
    Public FLAG_CheckLog As Boolean
    ''' <summary>
    ''' One handler covers both sources and the switch matching, so a failure anywhere, such as an
    ''' unreadable arguments file, ends the parse; only the flags set so far stay.
    ''' </summary>
    Public Sub initCommandlineArguments()

        EXIT_CODES_ACTIVE = True

        Dim sString, sActiveString As String

        Dim sCommand() As String

        Dim inCommand As Short

        Dim MyFile As Scripting.File

        Dim inStream As IO.StreamReader

        Try
100:        If Scripting.FSO.FileExists(My.Application.Info.DirectoryPath & "\arguments") Then
102:            logMessage("Detected (arguments) file. Reading...")

104:            MyFile = Scripting.FSO.GetFile(My.Application.Info.DirectoryPath & "\arguments")
108:            inStream = New IO.StreamReader(MyFile.Path)

110:            If Not inStream.EndOfStream Then
112:                sString = inStream.ReadToEnd
                    ' Line breaks become spaces so every line of the file yields words; CRLF is
                    ' replaced before LF so a Windows line break gives one space, not two.
                    sString = Replace(sString, vbCrLf, " ")
                    sString = Replace(sString, vbLf, " ")
                    ' Slashes also become spaces, so "/fast/quiet" and "fast quiet" both give the
                    ' words fast and quiet. Tabs are not replaced, so tab-separated switches stay
                    ' in one word. Empty words left by runs of spaces are dropped by the length
                    ' check below.
                    sString = Replace(sString, "/", " ")

114:                sCommand = Split(sString)
116:                For inCommand = 0 To UBound(sCommand)
118:                    If Len(sCommand(inCommand)) > 0 And sCommand(inCommand) <> " " Then
126:                        sActiveString = sCommand(inCommand)

128:                        If Len(COMMANDLINE) = 0 Then
130:                            COMMANDLINE = sActiveString
                            Else
132:                            COMMANDLINE = COMMANDLINE & " " & sActiveString
                            End If
                        End If
                    Next
                Else
                    ' Reached when the file exists but the reader is at its end at once, that is,
                    ' the file has no content.
                    logMessage("Arguments file was empty. Shame on you!")
                End If
134:            inStream.Close()
136:            inStream = Nothing
138:            MyFile = Nothing
            End If
140:        If Len(Command) > 0 Then

                ' Splitting on "/" and starting at index 1 drops anything before the first slash.
                ' Example: "x /fast /quiet" gives "x ", "fast ", "quiet", so x is lost and
                ' COMMANDLINE gets "fast  quiet" with a doubled space; "/fast quiet" keeps quiet,
                ' since the words are split on spaces later.
                logMessage("Parsing Detected Commandline Arguments...")
                'Parse the string to get the commands
                ReDim sCommand(0)

142:            sCommand = Split(Command(), "/")

144:            For inCommand = 1 To UBound(sCommand)
146:                If Len(sCommand(inCommand)) > 0 And sCommand(inCommand) <> " " Then

148:                    If Len(COMMANDLINE) = 0 Then
150:                        COMMANDLINE = sCommand(inCommand)
                        Else
152:                        COMMANDLINE = COMMANDLINE & " " & sCommand(inCommand)
                        End If
                    End If
                Next

            End If

            ' The final split is on single spaces, so doubled spaces yield empty words; those fail
            ' the length test below and are ignored.
            ReDim sCommand(0)
154:        sCommand = Split(COMMANDLINE, " ")

            'Let's FINALLY parse the commands
156:        For inCommand = 0 To UBound(sCommand)
158:            sActiveString = UCase(sCommand(inCommand))
                ' Words are uppercased first, so /Fast and /FAST match alike; one-letter words
                ' other than "?" are skipped, and words matching no case below are silently
                ' ignored.
                If Len(sActiveString) > 1 Or sActiveString = "?" Then
160:                Select Case sActiveString
                        ' Help builds the text, shows frmHelp modally over frmSweep, logs the
                        ' text, then End stops the whole process, so switches after it never take
                        ' effect.
                        Case "HELP", "?"
                            Dim sHelp As String

                            FLAG_Help = True

162:                        sHelp = "The following commandline arguments are available:" & vbCrLf & vbCrLf

                            sHelp = sHelp & "/verbose" & vbTab & "Show More In The Logs. (Use This Without /fast Or The /skip_'s For A Complete Error Report.)"
                            sHelp = sHelp & vbCrLf & vbTab & vbCrLf

                            sHelp = sHelp & "/skip_md5" & vbTab & "Skips MD5 Checks."
                            sHelp = sHelp & vbCrLf & vbTab & vbCrLf

                            sHelp = sHelp & "/skip_size" & vbTab & "Skips Size Checks."
                            sHelp = sHelp & vbCrLf & vbTab & vbCrLf

                            sHelp = sHelp & "/quiet" & vbTab & vbTab & "Auto Mode That Runs Without GUI."
                            sHelp = sHelp & vbCrLf & vbTab & vbCrLf

                            sHelp = sHelp & "/test" & vbTab & vbTab & "Sweeper Will NOT Delete Things."
                            sHelp = sHelp & vbCrLf & vbTab & vbCrLf

                            sHelp = sHelp & "/no_trim" & vbTab & "Will NOT Trim Empty Directories. (Why Would You Use This?"
                            sHelp = sHelp & vbCrLf & vbTab & vbCrLf

                            sHelp = sHelp & "/? or /help" & vbTab & "shows this help list"
                            sHelp = sHelp & vbCrLf

                            ' ShowDialog blocks until frmHelp is closed; only then is the text
                            ' logged and the program ended.
                            frmHelp.ShowDialog(frmSweep)
166:                        FLAG_Help = True

168:                        logMessage(sHelp)

                            End
                        Case "VERBOSE"
                            ' Changes the level only when it is exactly All; any other level is
                            ' left as it is.
                            If LogVerboseLvl = Verbosity.All Then LogVerboseLvl = Verbosity.Verbose

                        Case "DEBUG"
                            ' Compares the level's numeric value, so this applies only while it is
                            ' DebugOnly or lower.
                            If LogVerboseLvl <= Verbosity.DebugOnly Then LogVerboseLvl = Verbosity.DebugOnly

                        Case "FAST"
                            FLAG_Fast = True

                        Case "SKIP_MD5"
                            FLAG_Skip_Md5 = True
                        Case "SKIP_SIZE"
                            FLAG_Skip_Size = True

                        Case "QUIET"
                            FLAG_Quiet = True
                        Case "NO_TRIM"
                            FLAG_NoTrim = True

                        ' Undoes the True set at the start of the parse.
                        Case "NOEXITCODES"
                            EXIT_CODES_ACTIVE = False
                        Case "TEST"
                            FLAG_Testing = True
                    End Select
                End If
            Next
186:        If Len(COMMANDLINE) > 0 Then
188:            If LogVerboseLvl >= Verbosity.Verbose Then
190:                logMessage("Sweeper is running with the following arguments: " & COMMANDLINE)
                End If
            End If

        Catch ex As Exception
            ' Erl gives the number of the last labelled line reached, such as 112 when reading the
            ' file failed.
            MessageBox.Show("Error Detected: " & Err.Description & "in CommandLine.initCommandlineArguments At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
    End Sub
#End Region
End Module
