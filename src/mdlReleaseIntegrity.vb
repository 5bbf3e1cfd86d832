' Decides whether the installed release matches the integrity manifests shipped beside the
' application. indexRTIFiles finds .RTI and .RTIZ files in the application folder, extracts
' compressed ones with bin\7za.exe, and decrypts each into FSOTemp. It then passes each file to
' indexRTIFile, which fills releaseTags and the current rtiOfficial slot from tag lines. After the
' "#Integrity" marker, indexRTIFile appends one rtiEntries record per listed file.
' isReleaseOfficial then checks each record against FSOAPDir by size and MD5, and lists every
' matched name in checkedFiles. Only after that can checkFolderIntegrity flag unlisted files under
' translations and modules.
#Region "Imports"

Option Strict On
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Security
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.CompilerServices


#End Region

Module mdlReleaseIntegrity

#Region "Declarations"
    ''' <summary>
    ''' Holds one decrypted manifest (pack). rtiOfficial keeps these from index 1 upward, and the
    ''' slot number is the running pack count in indexRTIFiles.
    ''' </summary>
    Public Structure typeRTIOfficial
        Dim notes As String
        ''' <summary>
        ''' Full path of the decrypted temporary copy. indexRTIFiles deletes that copy right after
        ''' indexing it, so the path is kept only as a record.
        ''' </summary>
        Dim rti As String
        ''' <summary>
        ''' Name of the manifest file in the application folder. isReleaseOfficial matches it
        ''' against typeRTIEntries.rti to find the pack that owns a file record.
        ''' </summary>
        Dim FileName As String
        Dim title As String
        Dim author As String
        Dim web As String
        Dim RtiDate As String
        ''' <summary>
        ''' True when this pack's NAME value began with "ADDON: ".
        ''' </summary>
        Dim addon As Boolean
        ''' <summary>
        ''' Set True only after a successful decrypt. isReleaseOfficial sets it False as soon as any
        ''' file this pack lists is missing or differs in size or hash.
        ''' </summary>
        Dim official As Boolean
    End Structure

    ''' <summary>
    ''' Holds one file record from a manifest's integrity section, which is three lines: FileName,
    ''' FileSize, FileHash.
    ''' </summary>
    Public Structure typeRTIEntries
        ''' <summary>
        ''' Name of the manifest the record came from; it is the same string stored in
        ''' typeRTIOfficial.FileName.
        ''' </summary>
        Dim rti As String
        ''' <summary>
        ''' Path relative to FSOAPDir, for example "modules\x.dll". This exact text, followed by
        ''' "|", is what checkFolderIntegrity looks for in checkedFiles.
        ''' </summary>
        Dim name As String
        Dim Size As Integer
        Dim Hash As String
        Dim ref As Boolean
    End Structure


    ''' <summary>
    ''' Release-wide values merged from all packs. Main-pack NAME and NOTES values are put in front,
    ''' and addon values are appended after them.
    ''' </summary>
    Public Structure typeTags
        ''' <summary>
        ''' Goes up by one for each pack found and down by one when its decrypt fails. Nothing shown
        ''' here resets it.
        ''' </summary>
        Dim numberOfPacks As Integer
        Dim releaseName As String
        Dim releaseAuthor As String
        Dim releaseDate As String
        Dim releaseNotes As String
        Dim releaseWebPage As String
        Dim releaseWindowsVersion As String
        Dim releaseSystemLanguage As String
    End Structure

    ''' <summary>
    ''' Index 0 is left empty by ReDim rtiOfficial(0); packs start at 1, which is why every loop
    ''' over it runs from 1 to UBound.
    ''' </summary>
    Public rtiOfficial() As typeRTIOfficial
    Public releaseTags As typeTags
    ''' <summary>
    ''' Only ever ORed with a failed folder check, so once any extra file is found it stays True.
    ''' </summary>
    Public rtiPlantedFile As Boolean
    ''' <summary>
    ''' Index 0 is an unused placeholder, so UBound(rtiEntries) equals the number of file records
    ''' loaded.
    ''' </summary>
    Public rtiEntries() As typeRTIEntries
    ''' <summary>
    ''' Relative names of manifest files that exist on disk, each ending in "|" (for example
    ''' "modules\a.dll|"). The "|" stops a search for one name from matching the start of a longer
    ''' one.
    ''' </summary>
    Dim checkedFiles As String
#End Region

#Region "Integrity Checking Subs"
    ''' <summary>
    ''' Returns the file's MD5 as upper-case text, so it can be compared with UCase of the manifest
    ''' hash. If an exception occurs, no value is assigned and the caller gets Nothing.
    ''' </summary>
    Public Function getMD5HashFromFile(ByRef whichFile As String) As String
        Try
            ' A 32-character fixed-length buffer, the length of an MD5 hex string; values assigned
            ' to it are padded or cut to 32 characters.
            Dim getHash As New VB6.FixedLengthString(32)

100:        getHash.Value = Space(32)
102:        getHash.Value = HashModule.GetFileMD5HashCode(whichFile, 1024)

104:        getMD5HashFromFile = UCase(getHash.Value)

        Catch caught As Exception
            ' Erl reports the last numeric label reached in this procedure (100, 102 or 104),
            ' which shows the step that failed.
            MessageBox.Show(caught.Message + vbCrLf + "in getMD5HashFromFile At Line " + Erl.ToString, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logMessage(caught.Message + "in getMD5HashFromFile At Line " + Erl.ToString, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns False if any file under whichFolder, except THUMBS.DB, is not listed in
    ''' checkedFiles. RelativePath is the folder's path relative to FSOAPDir and ends in "\". Each
    ''' extra file is logged, counted, and its full path added to DelFiles.
    ''' </summary>
    Private Function checkFolderIntegrity(ByRef whichFolder As Scripting.Folder, ByVal RelativePath As String) As Boolean
        Try
            Dim y As Integer, tempFile As Scripting.File, tempFolder As Scripting.Folder, T_Integrity As Boolean
            Dim dString As String

100:        T_Integrity = True
            ' The search text is RelativePath + name + "|", for example "translations\de.lng|".
            ' CompareMethod.Text makes the lookup ignore letter case.
            For i As Integer = 0 To whichFolder.File_Count - 1
                dString = whichFolder.Files(i).Path
                tempFile = New Scripting.File(dString)
                If Not tempFile Is Nothing Then
102:                If Not strEquals(tempFile.Name, "THUMBS.DB") Then
104:                    If InStr(1, checkedFiles, RelativePath + tempFile.Name & "|", CompareMethod.Text) = 0 Then
                            T_Integrity = False
                            ExtraFiles = True
                            ExtraFilesCount += 1
106:                        logMessage("EXTRA FILE: '..\" & RelativePath & tempFile.Name, False)
108:                        dString = tempFile.Path
110:                        DelFiles.Add(dString)
                        End If
                    End If
                End If
            Next
112:        For y = 0 To whichFolder.Folder_Count - 1
                ' Recurses into each subfolder except "Custom Modules", extending RelativePath,
                ' for example "modules\" becomes "modules\sub\". And does not short-circuit, so
                ' the recursion still runs after a failure and every extra file is reported.
                tempFolder = New Scripting.Folder(whichFolder.SubFolders(y))
114:            If Not strEquals(tempFolder.Name, "Custom Modules") Then
116:                T_Integrity = T_Integrity And checkFolderIntegrity(tempFolder, RelativePath & tempFolder.Name + "\")
                End If
            Next
118:        checkFolderIntegrity = T_Integrity
120:        rtiPlantedFile = rtiPlantedFile Or Not T_Integrity
        Catch caught As Exception
            MessageBox.Show(caught.Message + vbCrLf + "In prjSweeper.checkFolderIntegrity At Line " & Erl.ToString, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logMessage(caught.Message + "In prjSweeper.checkFolderIntegrity At Line " + Erl.ToString, False)
            ' An exception makes the whole folder count as failed.
            checkFolderIntegrity = False
        End Try
    End Function
    ''' <summary>
    ''' Parses one decrypted manifest. Precondition: the caller has already grown rtiOfficial,
    ''' because every tag is written to rtiOfficial(UBound(rtiOfficial)). Tag lines are split at the
    ''' first "=" only, so values may contain "="; a tag line with no "=" throws and ends parsing
    ''' through the handler.
    ''' </summary>
    Private Sub indexRTIFile(ByRef WhichFile As Scripting.File)
        Dim tempRtiFile As System.IO.StreamReader = Nothing
        Try
            Dim tempLine As String, tempName As String
            Dim tempHash As String, u As Integer, tempSize As Integer, tempTag As String, tempValue As String
            Dim nameParts() As String


100:        If Scripting.FSO.FileExists(WhichFile.Path) Then
102:            tempRtiFile = New System.IO.StreamReader(WhichFile.Path)
                ' Reads the tag section until end of file or an exact "#Integrity" line. Blank
                ' lines, lines starting with "#", and lines ending in "#Tags" are skipped.
                Do
104:                tempLine = tempRtiFile.ReadLine
106:                If (Not Left(tempLine, 1) = "#") And (Not tempLine = "") Then
110:                    If Not strEquals(Right(tempLine, Len("#Tags")), "#Tags") Then
112:                        tempTag = Split(tempLine, "=", 2)(0)
116:                        tempValue = Split(tempLine, "=", 2)(1)
118:                        Select Case UCase(tempTag)
                                ' An addon's name is appended and a main name is put in front, so
                                ' the main pack comes first whatever the file order. For example,
                                ' reading "ADDON: Extra" and then "Base" gives "Base + Extra".
                                Case "NAME"
120:                                If strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
122:                                    releaseTags.releaseName += (" + " + Right(tempValue, Len(tempValue) - Len("ADDON: ")))
124:                                    rtiOfficial(UBound(rtiOfficial)).title = decodeUTF8(Right(tempValue, Len(tempValue) - Len("ADDON: ")))
126:                                    rtiOfficial(UBound(rtiOfficial)).addon = True
                                    Else
128:                                    releaseTags.releaseName = tempValue + releaseTags.releaseName
130:                                    rtiOfficial(UBound(rtiOfficial)).title = decodeUTF8(tempValue)
132:                                    rtiOfficial(UBound(rtiOfficial)).addon = False
                                    End If
                                ' AUTHOR and DATE change releaseTags only for a main pack; an
                                ' addon's value is stored only on its own rtiOfficial slot with
                                ' the prefix removed.
                                Case "AUTHOR"
134:                                If Not strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
136:                                    releaseTags.releaseAuthor = tempValue
138:                                    rtiOfficial(UBound(rtiOfficial)).author = decodeUTF8(tempValue)
                                    Else
140:                                    rtiOfficial(UBound(rtiOfficial)).author = decodeUTF8(Right(tempValue, Len(tempValue) - Len("ADDON: ")))

                                    End If
                                Case "DATE"
142:                                If Not strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
144:                                    releaseTags.releaseDate = tempValue
146:                                    rtiOfficial(UBound(rtiOfficial)).RtiDate = decodeUTF8(tempValue)
                                    Else
148:                                    rtiOfficial(UBound(rtiOfficial)).RtiDate = decodeUTF8(Right(tempValue, Len(tempValue) - Len("ADDON: ")))
                                    End If
                                ' Uses the same ordering as NAME: main notes go in front and addon
                                ' notes are appended, each separated by "<br><br>".
                                Case "NOTES"
160:                                If strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
162:                                    releaseTags.releaseNotes = releaseTags.releaseNotes & "<br><br>" & Right(tempValue, Len(tempValue) - Len("ADDON: "))
164:                                    rtiOfficial(UBound(rtiOfficial)).notes = decodeUTF8(Right(tempValue, Len(tempValue) - Len("ADDON: ")))
                                    Else
166:                                    releaseTags.releaseNotes = tempValue + "<br><br>" + releaseTags.releaseNotes
168:                                    rtiOfficial(UBound(rtiOfficial)).notes = decodeUTF8(tempValue)
                                    End If
                                Case "WEBPAGE"
170:                                If Not strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
172:                                    If strEquals(Left(tempValue, Len("HTTP://")), "HTTP://") Then
174:                                        releaseTags.releaseWebPage = tempValue
176:                                        rtiOfficial(UBound(rtiOfficial)).web = tempValue

                                        Else
178:                                        releaseTags.releaseWebPage = "http://" + tempValue
180:                                        rtiOfficial(UBound(rtiOfficial)).web = "http://" + tempValue

                                        End If
                                    Else
182:                                    If strEquals(Left(Right(tempValue, Len(tempValue) - Len("ADDON: ")), Len("HTTP://")), "HTTP://") Then
184:                                        releaseTags.releaseWebPage = Right(tempValue, Len(tempValue) - Len("ADDON: "))
186:                                        rtiOfficial(UBound(rtiOfficial)).web = Right(tempValue, Len(tempValue) - Len("ADDON: "))
                                        Else
188:                                        releaseTags.releaseWebPage = "http://" & Right(tempValue, Len(tempValue) - Len("ADDON: "))
190:                                        rtiOfficial(UBound(rtiOfficial)).web = "http://" & Right(tempValue, Len(tempValue) - Len("ADDON: "))
                                        End If
                                    End If
                                ' An addon forces "ANY", overwriting any value a main pack read
                                ' earlier; SYSTEMLANGUAGE below works the same way.
                                Case "WINDOWSVERSION"
192:                                If Not strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
194:                                    releaseTags.releaseWindowsVersion = tempValue
                                    Else
196:                                    releaseTags.releaseWindowsVersion = "ANY"
                                    End If
                                Case "SYSTEMLANGUAGE"
198:                                If Not strEquals(Left(tempValue, Len("ADDON: ")), "ADDON: ") Then
200:                                    releaseTags.releaseSystemLanguage = tempValue
                                    Else
202:                                    releaseTags.releaseSystemLanguage = "ANY"
                                    End If
                                Case Else
204:                                If LogVerboseLvl > Verbosity.All Then
                                        logMessage("Unsuppoted Command: " & tempLine, False)
                                    End If
                            End Select
                        End If
                    End If
206:
                Loop While Not (tempRtiFile.EndOfStream Or tempLine = "#Integrity")
208:            If tempRtiFile.EndOfStream Then
210:                tempRtiFile.Close()
212:                tempRtiFile = Nothing
                    ' A file with no lines after "#Integrity" adds tags but no file records.
                    Exit Sub
                End If

214:            While Not tempRtiFile.EndOfStream
216:                tempName = tempRtiFile.ReadLine
                    ' Lines of 3 characters or fewer are skipped as separators. Prefixes are
                    ' removed by length alone, without checking their text. Val turns a size with
                    ' no leading number into 0.
                    If tempName.Length > 3 Then
218:                    tempName = Right(tempName, (Len(tempName) - Len("FileName: ")))
220:                    tempValue = tempRtiFile.ReadLine
222:                    tempSize = CInt(Val(Right(tempValue, (Len(tempValue) - Len("FileSize: ")))))
224:                    tempHash = tempRtiFile.ReadLine
226:                    tempHash = Right(tempHash, (Len(tempHash) - Len("FileHash: ")))
228:                    nameParts = Split(tempName, "\")
                        ' THUMBS.DB records are dropped, to match checkFolderIntegrity, which
                        ' never counts THUMBS.DB as an extra file.
                        If Not strEquals(nameParts(UBound(nameParts)), "THUMBS.DB") Then
230:                        u = UBound(rtiEntries) + 1
232:                        ReDim Preserve rtiEntries(u)
234:                        rtiEntries(u).name = tempName
236:                        rtiEntries(u).Size = tempSize
238:                        rtiEntries(u).Hash = tempHash
240:                        rtiEntries(u).rti = WhichFile.Name
                        End If
                    End If
                End While
242:            tempRtiFile.Close()
244:            tempRtiFile = Nothing
            End If
        Catch caught As Exception
            MessageBox.Show(caught.Message + vbCrLf + "In prjSweeper.indexRTIFile At Line " + Erl.ToString, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logMessage(caught.Message + "In prjSweeper.indexRTIFile At Line " + Erl.ToString, False)
            ' Closes the reader if parsing failed part-way, so the caller can still delete the
            ' temporary copy.
            If tempRtiFile IsNot Nothing Then tempRtiFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Tells the JIT not to inline or optimize this method.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)> _
    Public Function indexRTIFiles() As Integer
        Try
            Dim gotExtracted As Boolean, RtiProject As Integer
            Dim tempFile As Scripting.File, tempFilePath As String
            Dim tempName() As String, tempFolder As Scripting.Folder
            ' Clears all file records, leaving only the placeholder slot 0, so each call rebuilds
            ' the index from scratch.
            ReDim rtiEntries(0)
            tempName = Nothing
            tempFilePath = Nothing
100:        tempFolder = Scripting.FSO.GetFolder(Scripting.FSO.GetAbsolutePathName(My.Application.Info.DirectoryPath))
            RtiProject = 0

102:        ReDim rtiOfficial(0)
            logMessage("Looking For RTI Files...", False)
            ' Each file's type is taken from the text after its last ".". For a .RTIZ the
            ' extracted path is built from the text before the first ".", so "pack.v2.rtiz" is
            ' expected as "pack.RTI" in FSOTemp.
            For i As Integer = 0 To tempFolder.File_Count - 1
104:            tempFile = tempFolder.Files(i)
106:            tempName = Split(tempFile.Name, ".")
108:            If strEquals(tempName(UBound(tempName)), "RTIZ") Then
110:                tempFilePath = FSOTemp.Path & "\" & tempName(0) & ".RTI"
112:                gotExtracted = True
114:                logMessage("Extracting RTI: " + tempFile.Name, False)
118:                executeCommand("""" + Scripting.FSO.GetAbsolutePathName(My.Application.Info.DirectoryPath & "\bin\7za.exe") + """ x """ + tempFile.Path + """ -o""" + FSOTemp.Path + """ -y")
                End If
120:            If strEquals(tempName(UBound(tempName)), "RTI") Then
122:                tempFilePath = tempFile.Path
124:                If Scripting.FSO.FileExists(tempFile.Path) Then
                        ' A plain .RTI file is used where it is. The decrypted copy still goes to
                        ' FSOTemp under the original file name, and that copy is removed after
                        ' indexing.
                        gotExtracted = True
                    Else
                        logMessage("Failed to Unzip File: " & tempFilePath, False)
                        gotExtracted = False
                    End If
                End If
126:            If gotExtracted Then
128:                logMessage("Found RTI: " + tempFile.Name, False)
130:                gotExtracted = False
132:                RtiProject += 1
                    ' Grows rtiOfficial before indexRTIFile runs, because indexRTIFile writes to
                    ' the last slot.
                    ReDim Preserve rtiOfficial(RtiProject)
134:                releaseTags.numberOfPacks += 1
136:                If decryptFile(tempFilePath, FSOTemp.Path & "\" & tempFile.Name, "#$-AutoPatcher5.6-$#-2F6957F218AFD26F63D51DF32D5EB558") Then
138:                    rtiOfficial(RtiProject).rti = Scripting.FSO.GetFile(FSOTemp.Path & "\" & tempFile.Name).Path
139:                    rtiOfficial(RtiProject).FileName = tempFile.Name
140:                    rtiOfficial(RtiProject).official = True
142:                    indexRTIFile(Scripting.FSO.GetFile(FSOTemp.Path & "\" & tempFile.Name))
144:                    If Scripting.FSO.FileExists(FSOTemp.Path & "\" & tempFile.Name) Then
146:                        Scripting.FSO.DeleteFile(FSOTemp.Path & "\" & tempFile.Name)
                        End If

                    Else
                        ' Undoes the counters so the return value counts only packs that
                        ' decrypted. The next pack then reuses this slot number.
                        releaseTags.numberOfPacks -= 1
                        RtiProject -= 1
                        logMessage("Failed To Decrypt RTI File: " & tempFilePath, False)
                    End If

                End If

            Next
148:        logMessage("Done Looking For RTI Files.", False)

            ' Number of packs indexed. An exception leaves the default 0, which isReleaseOfficial
            ' treats as "not official".
            indexRTIFiles = RtiProject
        Catch caught As Exception
            MessageBox.Show(caught.Message + vbCrLf + "In prjSweeper.indexRTIFiles At Line " & Erl.ToString, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logMessage("", False)
            logMessage(caught.Message + "In prjSweeper.indexRTIFiles At Line " + Erl.ToString, False)
        End Try

    End Function


    ''' <summary>
    ''' Returns True only if at least one pack was indexed, every listed file exists and passes the
    ''' enabled checks, and neither translations nor modules holds an unlisted file. Also sets the
    ''' global mismatch, missing-file and extra-file flags and counters, and logs a notice for each
    ''' pack left unofficial.
    ''' </summary>
    Public Function isReleaseOfficial() As Boolean
        Try
            Dim tempFolder As Scripting.Folder = Nothing
100:        If indexRTIFiles() > 0 Then
                ' Starts True and becomes False on the first missing or mismatched file. Scanning
                ' continues so that every problem is counted and every affected pack is marked.
                Dim foundRti As Boolean
                foundRti = True
                logMessage("Performing Checks...", False)
                Dim absence As Boolean
                ' Adds the number of file records, since slot 0 is empty.
                FileCount += UBound(rtiEntries)

102:            For i As Integer = 1 To UBound(rtiEntries)
                    absence = True
104:                If UBound(rtiOfficial) > 0 Then
                        For rof As Integer = 1 To UBound(rtiOfficial)
106:                        If rtiOfficial(rof).FileName = rtiEntries(i).rti Then
108:                            absence = rtiOfficial(rof).official
                            End If
                        Next
                    End If
110:                If Scripting.FSO.FileExists(FSOAPDir.Path & "\" & rtiEntries(i).name) Then
112:                    checkedFiles = (checkedFiles & rtiEntries(i).name & "|")
                        ' Records the file as present before any comparison, so it is never called
                        ' extra later. DoEvents keeps the window responsive during long hash runs.
                        Application.DoEvents()
113:
                        Dim UnOfficialFile As Boolean, temp_Size As Integer, temp_Hash As String
                        UnOfficialFile = False
114:
115:                    If Not (FLAG_Skip_Size Or FLAG_Fast) Then
                            ' Size is skipped when FLAG_Skip_Size or FLAG_Fast is set. For
                            ' example, expected 1024 and found 1000 sets UnOfficialFile, and the
                            ' MD5 step below is then skipped.
                            temp_Size = CInt(Scripting.FSO.GetFile(FSOAPDir.Path & "\" & rtiEntries(i).name).Size)
116:                        If Not (temp_Size = rtiEntries(i).Size) Then
118:                            UnOfficialFile = True
                                SizeMissMatch = True
                                SizeMissMatchCount += 1
120:                            If LogVerboseLvl > Verbosity.All Then
                                    logMessage("UNOFFICIAL SIZE: File '" & rtiEntries(i).name & "' (RTI:'" & rtiEntries(i).rti & "')", False)
                                    logMessage("                 Expected: " & CStr(rtiEntries(i).Size) & " Got " & CStr(temp_Size), False)
                                End If
                            End If
                        End If

122:                    If Not (FLAG_Skip_Md5 Or FLAG_Fast) And Not UnOfficialFile Then
                            ' Hashing runs only when the size check did not already fail and
                            ' neither FLAG_Skip_Md5 nor FLAG_Fast is set.
                            temp_Hash = getMD5HashFromFile(FSOAPDir.Path & "\" & rtiEntries(i).name)
124:                        If Not strEquals(temp_Hash, UCase(rtiEntries(i).Hash)) Then
126:                            UnOfficialFile = True
                                MD5MissMatch = True
                                MD5MissMatchCount += 1
128:                            If LogVerboseLvl > Verbosity.All Then
                                    logMessage("UNOFFICIAL MD5 HASH: - File '" & rtiEntries(i).name & "' (RTI:'" & rtiEntries(i).rti & "')", False)
                                    logMessage("                       Expected: " & UCase(rtiEntries(i).Hash) & " Got " & temp_Hash, False)
                                End If
                            End If
                        End If
130:                    If UnOfficialFile Then
132:                        foundRti = False
134:                        If UBound(rtiOfficial) > 0 Then
136:                            For rof As Integer = 1 To UBound(rtiOfficial)
138:                                If rtiOfficial(rof).FileName = rtiEntries(i).rti Then
140:                                    rtiOfficial(rof).official = False
                                    End If
                                Next
                            End If
                        End If


                    Else
                        ' A missing file marks its owning pack unofficial, just like a mismatch,
                        ' but does not add the name to checkedFiles.
                        foundRti = False
                        MissingFiles = True
                        MissingFilesCount += 1
142:                    If LogVerboseLvl > Verbosity.All Then
                            logMessage("UNOFFICIAL MISSING: File '" & rtiEntries(i).name & "' (RTI:'" & rtiEntries(i).rti & "')", False)
                        End If
144:                    If UBound(rtiOfficial) > 0 Then
146:                        For rof As Integer = 1 To UBound(rtiOfficial)
148:                            If rtiOfficial(rof).FileName = rtiEntries(i).rti Then
150:                                rtiOfficial(rof).official = False
                                End If
                            Next

                        End If
                    End If
                Next
152:            isReleaseOfficial = foundRti
                ' Tells the user about each pack whose official flag is now False.
                If UBound(rtiOfficial) > 0 Then
154:                For i As Integer = 1 To UBound(rtiOfficial)
158:                    If Not rtiOfficial(i).official Then
                            logMessage("", False)
                            logMessage("The Script '" & rtiOfficial(i).title & "' Is In UnOfficial Status. If You Do Not See Why Above And Want To Know Why,", False)
                            logMessage("        Run Sweeper.exe with /verbose CommandLine", False)
                        End If
                    Next
                End If

                If Scripting.FSO.FolderExists(FSOAPDir.Path & "\Custom Modules") Then
                    logMessage("I see your Custom Modules folder. ＼（＠￣∇￣＠）／", False)
                End If


160:            If Scripting.FSO.FolderExists(FSOAPDir.Path & "\translations") Then
                    tempFolder = Scripting.FSO.GetFolder(FSOAPDir.Path & "\translations")
                    If Not tempFolder.Path = "" Then
                        ' Runs after the entry loop because it depends on checkedFiles being
                        ' complete. And does not short-circuit, so the folder is scanned even when
                        ' the result is already False.
                        isReleaseOfficial = isReleaseOfficial And checkFolderIntegrity(tempFolder, "translations\")
                    End If
162:
                End If
164:            If Scripting.FSO.FolderExists(FSOAPDir.Path & "\modules") Then
                    tempFolder = Scripting.FSO.GetFolder(FSOAPDir.Path & "\modules")
                    If Not tempFolder.Path = "" Then
                        isReleaseOfficial = isReleaseOfficial And checkFolderIntegrity(tempFolder, "modules\")
                    End If
166:
                End If


            Else
168:            isReleaseOfficial = False
            End If

        Catch caught As Exception
            ' An exception leaves the return value at its default, False.
            MessageBox.Show(caught.Message + vbCrLf + "In prjSweeper.IsReleaseOfficial At Line " + Erl.ToString, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            logMessage("", False)
            logMessage(caught.Message + "In prjSweeper.IsReleaseOfficial At Line " + Erl.ToString, False)
        End Try

    End Function
#End Region
End Module
