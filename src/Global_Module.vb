' Gathers shared helpers: running command text as a hidden temporary batch file and blocking until
' it ends, re-decoding text whose UTF-8 bytes were read as system ANSI characters, accessors for
' resources and settings, and Folder, File, Drive and FileSystemObject classes built on System.IO.
' executeCommand names its batch file with TimeInMS and writes it under FSOTemp.Path. It starts
' the file with Shell, hands the process ID to waitForProcess and deletes the file through the
' shared Scripting.FSO instance. decodeUTF8 chains WToA and AToW, each of which calls a Win32
' conversion function twice: first to size a buffer, then to fill it. The Scripting classes build
' one another: FileSystemObject returns Folder and File objects, a Folder fills its File array and
' Drive when constructed, and the ParentFolder properties go back through FSO.GetParentFolderName.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices

Module mdlShellExecute
    Private Const PROCESS_ALL_ACCESS As Integer = &H1F047F
    ''' <summary>
    ''' GetExitCodeProcess reports this code (259) while a process is still running, and
    ''' waitForProcess polls until the code differs from it.
    ''' </summary>
    Private Const STILL_ACTIVE As Integer = &H103
    Private Const SC_CLOSE As Integer = &HF060
    Private Const MIIM_STATE As Integer = &H1
    Private Const MIIM_ID As Integer = &H2
    Private Const MFS_GRAYED As Integer = &H3
    Private Const WM_NCACTIVATE As Integer = &H86

    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function IsWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function GetSystemMenu Lib "user32" (ByVal hwnd As Integer, ByVal bRevert As Long) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer

    ''' <summary>
    ''' Builds a timestamp for file names from the clock time and the hundredths of VB.Timer: at
    ''' 14:05:09 with Timer at 50709.37, Format gives "50709.37", Right keeps "37", and the result
    ''' is "14-05-09.37". Hyphens stand in for colons, which a file name cannot hold.
    ''' </summary>
    Public Function TimeInMS() As String
        TimeInMS = VB6.Format(Now(), "HH-nn-ss") & "." & Right(VB6.Format(VB.Timer(), "#0.00"), 2)
    End Function

    ''' <summary>
    ''' Runs whichCommand as a batch script and returns True once the script has finished and its
    ''' file has been deleted. It returns False after any exception, which is also shown in a
    ''' message box.
    ''' </summary>
    Public Function executeCommand(ByRef whichCommand As String) As Boolean
        ' Starts True and only the Catch sets it False, so a run that completes without an
        ' exception counts as success.
        Dim successOrNot As Boolean = True

        Dim lRet As Integer
        Dim lExitCode As Integer
        Dim whichFileTxt As System.IO.StreamWriter
        ' Holds a name such as "modulecode-14-05-09.37.bat", built from TimeInMS so runs at
        ' different times get different names.
        Dim cmdName As String

        ' Order matters here. The writer is closed before Shell, so the batch file is complete and
        ' no longer held open when it runs. Shell starts it hidden with Wait set to False and
        ' returns its process ID. waitForProcess then blocks until that process ends, and only
        ' then is the file deleted. A failure at any step skips the steps after it, so the batch
        ' file can stay in the temp folder.
        Try
            '-> Temp Command File
102:        cmdName = "modulecode-" & TimeInMS() & ".bat"
104:        whichFileTxt = System.IO.File.CreateText(FSOTemp.Path & "\" & cmdName) '--> Temp Command File
106:        whichFileTxt.Write(whichCommand) '-> Generated Command String -> Temp Command File
108:        whichFileTxt.Close() '-> RELEASE Hot Command File to Execution
110:        whichFileTxt = Nothing '-> Release Object, to delete file...

            '-> Execute Me!
112:        lRet = Shell(FSOTemp.Path & "\" & cmdName, AppWinStyle.Hide, False) '-> FSOTemp.Path & "\" & cmdName
114:        lExitCode = waitForProcess(lRet) '-> waits for the process to finish

            '-> Cleanup -> Unattended
116:        Scripting.FSO.DeleteFile(FSOTemp.Path & "\" & cmdName)
        Catch ex As Exception
            ' Erl() returns the numeric label of the last labelled statement reached in the Try,
            ' such as 112 when Shell fails, which places the failure within the sequence.
            MessageBox.Show(ex.Message & vbCrLf & "in mdlShellExecute.executeCommand At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            successOrNot = False
        End Try

        Return successOrNot
    End Function

    ''' <summary>
    ''' Opens the process with the given ID, polls its exit code until it is no longer STILL_ACTIVE,
    ''' and returns that code. It returns 0 if an exception is raised. Application.DoEvents between
    ''' polls keeps the window processing messages, so other UI events can run while the caller
    ''' waits; the loop never sleeps.
    ''' </summary>
    Private Function waitForProcess(ByVal lProgID As Integer) As Integer
        ' Stays 0 unless the wait completes, so 0 is what the caller sees after an exception.
        Dim ProcessFound As Integer = 0

        Dim lRet As Integer
        Dim ProgHandle As Integer
        Dim lExitCode As Integer

        ' GetExitCodeProcess fills lExitCode through its ByRef argument, so the first read decides
        ' whether the loop runs at all: a process that has already ended skips it, and its code is
        ' returned straight away.
        Try
            'Get handle to prog
100:        ProgHandle = OpenProcess(PROCESS_ALL_ACCESS, 0, lProgID)

            'Get exit code from prog to see if it's still running
102:        GetExitCodeProcess(ProgHandle, lExitCode)

104:        Do While lExitCode = STILL_ACTIVE
106:            System.Windows.Forms.Application.DoEvents()
108:            GetExitCodeProcess(ProgHandle, lExitCode)
            Loop

            'Close handle to the prog
110:        CloseHandle(ProgHandle)

112:        ProcessFound = lExitCode
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & "in mdlShellExecute.waitForProcess At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            ' Unlike executeCommand, this handler also records the error text through logMessage.
            logMessage(ex.Message & "in mdlShellExecute.waitForProcess At Line " & Erl(), False)
        End Try

        Return ProcessFound
    End Function

End Module

''' <summary>
''' Converts text between UTF-16 strings and code-page encodings with the Win32 calls declared
''' below; decodeUTF8 is the only public entry point.
''' </summary>
Module mdlUnicode
    ' Code Utility used to Support Unicode in VB

    Private Const sCodePage As Integer = 65001 ' UTF-8

    ''' <summary>
    ''' Code page 0 tells the Win32 conversion functions to use the system ANSI code page. Passing
    ''' it as cpg skips the GetACP lookup, which runs only for -1, yet selects the same page.
    ''' </summary>
    Private Const CP_ACP As Short = 0
    Private Const CP_NONE As Short = 0
    Private Const CP_OEMCP As Short = 1
    Private Const CP_WINANSI As Short = 1004
    Private Const CP_WINUNICODE As Short = 1200

    Private Const MB_PRECOMPOSED As Integer = &H1
    Private Const MB_COMPOSITE As Integer = &H2
    Private Const MB_USEGLYPHCHARS As Integer = &H4

    Private Const CP_AWIN As Short = 101
    Private Const CP_709 As Short = 102
    Private Const CP_720 As Short = 103
    Private Const CP_A708 As Short = 104
    Private Const CP_A449 As Short = 105
    Private Const CP_TARB As Short = 106
    Private Const CP_NAE As Short = 107
    Private Const CP_V4 As Short = 108
    Private Const CP_MA2 As Short = 109
    Private Const CP_I864 As Short = 110
    Private Const CP_A437 As Short = 111
    Private Const CP_AMAC As Short = 112

    Private Const CP_HWIN As Short = 201
    Private Const CP_862I As Short = 202
    Private Const CP_7BIT As Short = 203
    Private Const CP_ISO As Short = 204

    ' MS-DOS Windows Codepages - PC-850.
    Private Const CP_H437 As Short = 205
    Private Const CP_HMAC As Short = 206

    'Legacy Codepage # Names
    Private Const CP_OEM_437 As Short = 437
    Private Const CP_ARABICDOS As Short = 708
    Private Const CP_DOS720 As Short = 720
    Private Const CP_IBM850 As Short = 850
    Private Const CP_IBM852 As Short = 852
    Private Const CP_DOS862 As Short = 862
    Private Const CP_IBM866 As Short = 866
    Private Const CP_THAI As Short = 874
    Private Const CP_JAPAN As Short = 932
    Private Const CP_CHINA As Short = 936
    Private Const CP_KOREA As Short = 949
    Private Const CP_TAIWAN As Short = 950
    Private Const CP_EASTEUROPE As Short = 1250 'Central European,Switzerland/Yugoslavia
    Private Const CP_RUSSIAN As Short = 1251 'Cyrillic (Windows)
    Private Const CP_WESTEUROPE As Short = 1252 'Western European, aka ANSI 1252
    Private Const CP_GREEK As Short = 1253 'Greek Windows codepage
    Private Const CP_TURKISH As Short = 1254 'Turkish
    Private Const CP_HEBREW As Short = 1255 'Hebrew
    Private Const CP_ARABIC As Short = 1256 'Arabic
    Private Const CP_BALTIC As Short = 1257 'Baltic (Windows Estonia, Latvia, Lithuania)
    Private Const CP_VIETNAMESE As Short = 1258 'Vietnamese Windows codepage

    'Legacy 7-bit ASCII 0-0x7F, 127 Bytes
    Private Const CP_ASCII As Short = 20127 'US-ASCII 7-bit (BS)
    Private Const CP_RUSSIANKOI8R As Short = 20866 'Russian - KOI8-R
    Private Const CP_RUSSIANKOI8U As Short = 21866 'Ukrainian - KOI8-U
    Private Const CP_ISOLATIN1 As Short = 28591 'ISO 8859-1 (Latin-1)
    Private Const CP_ISOEASTEUROPE As Short = 28592 'ISO 8859-2 (Latin-2)
    Private Const CP_ISOTURKISH As Short = 28593 'ISO 8859-3 (Latin-3)
    Private Const CP_ISOBALTIC As Short = 28594 'ISO 8859-4 (Latin-4)
    Private Const CP_ISORUSSIAN As Short = 28595 'ISO 8859-5 (Cyrillic)
    Private Const CP_ISOARABIC As Short = 28596 'ISO 8859-6 (Arabic)
    Private Const CP_ISOGREEK As Short = 28597 'ISO 8859-7 (Greek)
    Private Const CP_ISOHEBREW As Short = 28598 'ISO 8859-8 (Hebrew)
    Private Const CP_ISOTURKISH2 As Short = 28599 'ISO 8859-9 (Turkish)
    Private Const CP_ISOLATIN9 As Short = 28605 'ISO 8859-15 (Latin-9)

    'Windows supports two additional codepage names.
    Private Const CP_HEBREWLOG As Integer = 38598 'ISO 8859-8 (Hebrew-Logical)
    'in support of Hebrew MIME apps, allows wordwrap.

    Private Const CP_USER As Integer = 50000 'Reserved for user-specified use only

    'Autodetected Multi-byte decoding pseudonames.
    Private Const CP_AUTOALL As Integer = 50001
    Private Const CP_JAPANNHK As Integer = 50220 'Japanese NHK Alternate
    Private Const CP_JAPANESC As Integer = 50221 'Japanese Escape
    Private Const CP_JAPANSIO As Integer = 50222 'Japanese Shift-In-Out
    Private Const CP_KOREAISO As Integer = 50225 'Korean ISO (JOHAB)
    Private Const CP_TAIWANISO As Integer = 50227 'Taiwan ISO (BIG5)
    Private Const CP_CHINAISO As Integer = 50229 'China ISO (EUC)
    Private Const CP_AUTOJAPAN As Integer = 50932
    Private Const CP_AUTOCHINA As Integer = 50936
    Private Const CP_AUTOKOREA As Integer = 50949
    Private Const CP_AUTOTAIWAN As Integer = 50950
    Private Const CP_AUTORUSSIAN As Integer = 51251
    Private Const CP_AUTOGREEK As Integer = 51253
    Private Const CP_AUTOARABIC As Integer = 51256
    Private Const CP_JAPANEUC As Integer = 51932 'Japanese EUC
    Private Const CP_CHINAEUC As Integer = 51936 'Chinese EUC (GB)
    Private Const CP_KOREAEUC As Integer = 51949 'Korean EUC
    Private Const CP_TAIWANEUC As Integer = 51950 'Taiwanese EUC
    Private Const CP_CHINAHZ As Integer = 52936 'Chinese HZ (GB)

    Private Const CP_MAC_ROMAN As Short = 10000
    Private Const CP_MAC_JAPAN As Short = 10001
    Private Const CP_MAC_ARABIC As Short = 10004
    Private Const CP_MAC_GREEK As Short = 10006
    Private Const CP_MAC_CYRILLIC As Short = 10007
    Private Const CP_MAC_LATIN2 As Short = 10029
    Private Const CP_MAC_TURKISH As Short = 10081

    Private Const CP_DEFAULT As Short = 0
    Private Const CP_JOHAB As Short = 1361

    Private Const CP_SYMBOL As Short = 42

    Private Const CP_UTF8 As Integer = 65001
    Private Const CP_UTF7 As Integer = 65000
    Private Const CP_UNICODELITTLE As Short = 1200
    Private Const CP_UNICODEBIG As Short = 1201

    Private Const CP_UNKNOWN As Short = -1

    Private Const MB_ERR_INVALID_CHARS As Integer = &H8

    Private Const WC_DEFAULTCHECK As Integer = &H100
    Private Const WC_COMPOSITECHECK As Integer = &H200
    Private Const WC_DISCARDNS As Integer = &H10
    Private Const WC_SEPCHARS As Integer = &H20
    Private Const WC_DEFAULTCHAR As Integer = &H40

    Private Const LOCALE_IDEFAULTCODEPAGE As Integer = &HB
    Private Const LOCALE_IDEFAULTANSICODEPAGE As Integer = &H1004
    Private Const TCI_SRCCODEPAGE As Short = 2

    'DLL declarations for calling code page conversion routines
    Private Declare Function GetACP Lib "kernel32" () As Integer
    ''' <summary>
    ''' Both conversions are called with an input length of -1, so the input is read up to its
    ''' terminating null and the returned count includes that null.
    ''' </summary>
    Private Declare Function MultiByteToWideChar Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpMultiByteStr As IntPtr, ByVal cchMultiByte As Integer, ByVal lpWideCharStr As IntPtr, ByVal cchWideChar As Integer) As Integer
    Private Declare Function WideCharToMultiByte Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpWideCharStr As IntPtr, ByVal cchWideChar As Integer, ByVal lpMultiByteStr As IntPtr, ByVal cchMultiByte As Integer, ByVal lpDefaultChar As IntPtr, ByRef lpUsedDefaultChar As Integer) As Integer

    ''' <summary>
    ''' Reads the characters of st, through the pointer from mdlSweeper.StrPtr, as multibyte text in
    ''' code page cpg (the system ANSI page when -1) and returns them decoded. The first call has no
    ''' output buffer and returns the needed length in characters, terminator included. The second
    ''' call fills a buffer one character longer and returns the count written. For a
    ''' three-character result both calls return 4, the buffer holds 5 characters, and Left$ keeps
    ''' 3, dropping the terminator.
    ''' </summary>
    Private Function AToW( _
    ByVal st As String, _
    Optional ByVal cpg As Integer = -1, _
    Optional ByRef lFlags As Integer = 0) As String
        ' Does ANSI to Unicode Conversion
        Dim lLen As Integer
        Dim lRet As Integer
        Dim pst As IntPtr
        Dim pRet As IntPtr

        If cpg = -1 Then cpg = GetACP()

        pst = mdlSweeper.StrPtr(st)

        lLen = MultiByteToWideChar( _
        CodePage:=cpg, _
        dwFlags:=lFlags, _
        lpMultiByteStr:=pst, _
        cchMultiByte:=-1, _
        lpWideCharStr:=0, _
        cchWideChar:=0)

        ' The buffer is one character longer than the measured length, and only the first lRet - 1
        ' characters are kept below.
        Dim sRet As String = New String(System.Char.MinValue, lLen + 1)

        pRet = mdlSweeper.StrPtr(sRet)
        lRet = MultiByteToWideChar( _
        CodePage:=cpg, _
        dwFlags:=lFlags, _
        lpMultiByteStr:=pst, _
        cchMultiByte:=-1, _
        lpWideCharStr:=pRet, _
        cchWideChar:=Len(sRet))

        ' A failed conversion returns 0, making the length -1, which Left$ rejects with an
        ' exception, so no partial text is returned.
        AToW = Left$(sRet, lRet - 1)

    End Function
    ''' <summary>
    ''' Works like AToW in the other direction: it measures, then converts st into bytes of code
    ''' page cpg, passes no default character, and cuts off the terminator with the same lRet - 1
    ''' step.
    ''' </summary>
    Private Function WToA(ByVal st As String, Optional ByVal cpg As Integer = -1, Optional ByRef lFlags As Integer = 0) As String
        ' Does Unicode to ANSI conversion.
        Dim lLen As Integer
        Dim lRet As Integer
        Dim pst As IntPtr
        Dim pRet As IntPtr

        If (cpg = -1) Then cpg = GetACP()

        pst = mdlSweeper.StrPtr(st)

        lLen = WideCharToMultiByte( _
        CodePage:=cpg, _
        dwFlags:=lFlags, _
        lpWideCharStr:=pst, _
        cchWideChar:=-1, _
        lpMultiByteStr:=0, _
        cchMultiByte:=0, _
        lpDefaultChar:=0, _
        lpUsedDefaultChar:=0)

        Dim sRet As String = New String(System.Char.MinValue, lLen + 1)

        pRet = mdlSweeper.StrPtr(sRet)
        lRet = WideCharToMultiByte( _
        CodePage:=cpg, _
        dwFlags:=lFlags, _
        lpWideCharStr:=pst, _
        cchWideChar:=-1, _
        lpMultiByteStr:=pRet, _
        cchMultiByte:=Len(sRet), _
        lpDefaultChar:=0, _
        lpUsedDefaultChar:=0)

        WToA = Left$(sRet, lRet - 1)
    End Function

    ''' <summary>
    ''' Repairs text whose UTF-8 bytes were taken as system ANSI characters. WToA turns each
    ''' character back into its ANSI byte, then AToW reads those bytes as UTF-8. On code page 1252,
    ''' for example, the two characters "Ã©" become the single character "é" again.
    ''' </summary>
    Public Function decodeUTF8(ByVal cnvUni As String) As String
        Dim ansiString As String

        Dim decodedString As String = Nothing

        ' VB compares a Nothing string as equal to "", so both Nothing and "" leave early, and the
        ' function returns Nothing because no value was assigned.
        If (cnvUni = Nothing) Then
            Exit Function
        End If

        ansiString = WToA(cnvUni, CP_ACP)

        '-> MultiBytestoAnsi
        decodedString = AToW(ansiString, mdlUnicode.sCodePage)

        Return decodedString

    End Function


End Module

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Created on the first read of ResourceManager and reused for every later lookup.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing unless Culture is set; a Nothing culture makes lookups use the thread's
        ''' current UI culture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TheSweeper.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property fmt24_1() As Byte()
            Get
                ' ResourceManager.GetObject returns Nothing for a name it does not hold, and CType
                ' then yields a Nothing array rather than raising.
                Dim obj As Object = ResourceManager.GetObject("fmt24_1", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the single instance so its settings can be read and written from
        ''' several threads; Default always returns this same object.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Routes My.Settings to MySettings.Default, so every caller shares one settings object.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.TheSweeper.My.MySettings
            Get
                Return Global.TheSweeper.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

''' <summary>
''' Holds file-system classes built on System.IO in the shape of the scripting runtime's objects.
''' FSO is the single shared FileSystemObject used by Folder, File and executeCommand.
''' </summary>
Public Module Scripting
    Public FSO As New Scripting.FileSystemObject

    ''' <summary>
    ''' Holds a snapshot of one folder taken in the constructor: path, name, drive, immediate
    ''' subfolder paths and File objects. It is never refreshed, so later changes on disk are not
    ''' seen. A folder that does not exist leaves every field empty and both counts at 0.
    ''' </summary>
    Public Class Folder
        Private ThePath As String = ""
        Private TheName As String = ""
        ''' <summary>
        ''' Holds full paths from Directory.GetDirectories, not bare names.
        ''' </summary>
        Private TheSubFolders As String()
        Private TheSubFolderCount As Integer = 0
        Private TheFileCount As Integer = 0
        ''' <summary>
        ''' Holds File_Count + 1 slots after ReDim. The last slot stays Nothing and is never reached
        ''' through Files, whose index check stops at File_Count - 1.
        ''' </summary>
        Private TheFiles As Scripting.File()

        Public ReadOnly Drive As Scripting.Drive

        Public ReadOnly Property Path() As String
            Get
                Path = ThePath
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Name = TheName
            End Get
        End Property
        ''' <summary>
        ''' Builds a new Folder on each call from the path up to and including the last separator:
        ''' for "C:\Temp\Logs" that is "C:\Temp\". An empty Path gives Nothing.
        ''' </summary>
        Public ReadOnly Property ParentFolder() As Scripting.Folder
            Get
                If Path <> "" Then
                    ParentFolder = New Scripting.Folder(FSO.GetParentFolderName(Path))
                Else
                    ParentFolder = Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property Folder_Count() As Integer
            Get
                Folder_Count = TheSubFolderCount
            End Get
        End Property
        Public ReadOnly Property File_Count() As Integer
            Get
                File_Count = TheFileCount
            End Get
        End Property
        ''' <summary>
        ''' As the default property, folder(0) returns the first subfolder path. An index outside 0
        ''' to Folder_Count - 1 gives Nothing instead of raising an error.
        ''' </summary>
        Default Public ReadOnly Property SubFolders(ByVal Index As Integer) As String
            Get
                If Index < TheSubFolderCount And Index > -1 Then
                    SubFolders = TheSubFolders(Index)
                Else
                    SubFolders = Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property Files(ByVal Index As Integer) As Scripting.File
            Get
                If Index < TheFileCount And Index > -1 Then
                    Files = TheFiles(Index)
                Else
                    Files = Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Fills the snapshot only when APath exists; otherwise the object stays empty. An error is
        ''' shown in a message box and leaves in place whatever fields were set before it.
        ''' </summary>
        Sub New(ByVal APath As String)
            Dim DirSlash As Integer 'to get to which No in the array is the file located
            Dim TheSubFiles As String()
            Dim Count As Integer
            Try
100:            If (FSO.FolderExists(APath) = True) Then

                    ' Relative paths and forward slashes are normalised before the name is cut.
                    ' The Name is the text after the last "\" or "/": for "C:\Temp\Logs" InStrRev
                    ' gives 8 and Substring(8) gives "Logs". A root such as "C:\" gives an empty
                    ' Name.
                    APath = System.IO.Path.GetFullPath(APath)

                    ThePath = APath
102:                Me.Drive = New Scripting.Drive(APath)

104:                DirSlash = Math.Max(InStrRev(APath, "\", , CompareMethod.Text), InStrRev(APath, "/"))

106:                TheName = ThePath.Substring(DirSlash)

108:                TheSubFolders = System.IO.Directory.GetDirectories(Me.Path)
                    ' An empty folder gives an empty array whose UBound is -1, so the count is 0.
                    TheSubFolderCount = UBound(TheSubFolders) + 1

118:                TheSubFiles = System.IO.Directory.GetFiles(Me.Path)
                    TheFileCount = UBound(TheSubFiles) + 1
                    ReDim TheFiles(TheFileCount)

                    For Count = 0 To TheFileCount - 1
                        TheFiles(Count) = New Scripting.File(TheSubFiles(Count))
                    Next

                End If
            Catch ex As Exception
                ' Erl() gives the label of the last labelled step reached, for example 118 when
                ' listing the files fails.
                MessageBox.Show("Error Detected: " & ex.Message & "in Scripting.Folder.New() At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End Sub

    End Class

    Public Class File
        Private Size_Int As Long = 0
        Public ReadOnly Path As String
        Public ReadOnly Name As String

        ''' <summary>
        ''' Reads the length once and caches it, using 0 to mean not yet read, so a zero-byte file
        ''' is measured again on every call.
        ''' </summary>
        Public ReadOnly Property Size() As Long
            Get
                If Size_Int = 0 Then
                    Dim MyFile As New System.IO.FileInfo(Path)
                    Size_Int = MyFile.Length
                End If
                Return Size_Int
            End Get
        End Property
        Public ReadOnly Property ParentFolder() As Scripting.Folder
            Get
                If Path <> "" Then
                    ParentFolder = New Scripting.Folder(FSO.GetParentFolderName(Path))
                Else
                    ParentFolder = Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Path and Name are set only when the file exists; otherwise both stay Nothing. Name is
        ''' the text after the rightmost "\" or "/": for "C:\Temp\a.txt" InStrRev gives 8, and
        ''' Substring(8) gives "a.txt".
        ''' </summary>
        Sub New(ByVal APath As String)
            Dim DirSlash As Integer
            If (IO.File.Exists(APath) = True) Then
                DirSlash = Math.Max(InStrRev(APath, "\"), InStrRev(APath, "/"))
                Name = APath.Substring(DirSlash)
                Path = APath
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Takes the drive from the first segment before "\": "C:\Temp\Logs" gives DriveLetter "C" and
    ''' Path "C:\".
    ''' </summary>
    Public Class Drive
        Public ReadOnly Path As String = ""
        Public ReadOnly DriveLetter As String = ""

        Sub New(ByVal APath As String)
            Dim PathParts() As String = Split(APath, "\")
            DriveLetter = PathParts(0).Substring(0, 1)
            Path = PathParts(0) & "\"
        End Sub
    End Class

    Public Class FileSystemObject

        ''' <summary>
        ''' Tries Path as given, then the current directory joined to it with "\". Returns Nothing
        ''' when neither names an existing file.
        ''' </summary>
        Function GetFile(ByVal Path As String) As Scripting.File
            Dim pass As Boolean
            pass = IO.File.Exists(Path)
            If (pass = True) Then
                GetFile = New Scripting.File(Path)
            Else
                pass = FileExists(My.Computer.FileSystem.CurrentDirectory & "\" & Path)
                If (pass = True) Then
                    GetFile = New Scripting.File(My.Computer.FileSystem.CurrentDirectory & "\" & Path)
                Else
                    GetFile = Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Uses the same two-step lookup as GetFile, for folders; the Folder constructor then
        ''' normalises the path with GetFullPath.
        ''' </summary>
        Function GetFolder(ByVal Path As String) As Scripting.Folder
            Dim pass As Boolean
            pass = IO.Directory.Exists(Path)
            If (pass = True) Then
                GetFolder = New Scripting.Folder(Path)
            Else
                pass = IO.Directory.Exists(My.Computer.FileSystem.CurrentDirectory & "\" & Path)
                If (pass = True) Then
                    GetFolder = New Scripting.Folder(My.Computer.FileSystem.CurrentDirectory & "\" & Path)
                Else
                    GetFolder = Nothing
                End If
            End If
        End Function

        Function FileExists(ByVal Path As String) As Boolean
            FileExists = IO.File.Exists(Path)
        End Function

        Function FolderExists(ByVal Path As String) As Boolean
            FolderExists = IO.Directory.Exists(Path)
        End Function

        Sub DeleteFile(ByVal Path As String)
            IO.File.Delete(Path)
        End Sub

        ''' <summary>
        ''' Force is passed as Directory.Delete's recursive flag, so with False the call fails on a
        ''' folder that still has contents.
        ''' </summary>
        Sub DeleteFolder(ByVal Path As String, Optional ByVal Force As Boolean = False)
            IO.Directory.Delete(Path, Force)
        End Sub

        ''' <summary>
        ''' Returns True whenever the folder exists afterwards, including when it already existed,
        ''' and False only if it is still missing.
        ''' </summary>
        Function CreateFolder(ByVal Path As String) As Boolean
            CreateFolder = False
            If (IO.Directory.Exists(Path) = False) Then
                IO.Directory.CreateDirectory(Path)
            End If
            If (IO.Directory.Exists(Path) = True) Then
                CreateFolder = True
            End If
        End Function

        ''' <summary>
        ''' Keeps the trailing separator ("\" or "/"): "C:\Temp\a.txt" gives "C:\Temp\". A path with no separator
        ''' gives "".
        ''' </summary>
        Function GetParentFolderName(ByVal Path As String) As String
            Dim DirSlash As Integer = 0 'to get to which No in the array is the file located
            ' Takes the rightmost separator of either kind. With mixed separators, "C:\a/b" gives
            ' max(3, 5) = 5, so the result is "C:\a/".
            DirSlash = Math.Max(InStrRev(Path, "\", , CompareMethod.Text), InStrRev(Path, "/"))
            GetParentFolderName = Path.Substring(0, DirSlash)
        End Function

        Function BuildPath(ByVal Path_A As String, ByVal Path_B As String) As String
            BuildPath = ""
            Dim ThereIsADrive As Boolean = False
            ' VB compares a Nothing string as equal to "", so each pair of checks tests for an
            ' empty argument either way.
            If Path_A = Nothing Or Path_A = "" Or (Path_B = Nothing Or Path_B = "") Then
                BuildPath = Nothing
            Else


                ' A Path_A under four characters that ends in "\" is taken as a drive root such as
                ' "C:\", so "C:\" and "x" give "C:\x". Other paths always get a "\" inserted. Nothing
                ' or "" in either argument returns Nothing.
                If Path_A.Length < 4 And Right(Path_A, 1) = "\" Then
                    ThereIsADrive = True
                End If
                If (ThereIsADrive = True) Then
                    BuildPath = Path_A & Path_B
                Else
                    BuildPath = Path_A & "\" & Path_B
                End If
            End If
        End Function

        ''' <summary>
        ''' Relative paths are resolved against the process's current directory.
        ''' </summary>
        Function GetAbsolutePathName(ByVal APath As String) As String
            GetAbsolutePathName = System.IO.Path.GetFullPath(APath)
        End Function

        ''' <summary>
        ''' Maps 0 to the Windows folder, 1 to the system folder, 2 to temp and 3 to Program Files,
        ''' then wraps the path in a Folder; only these four values are mapped.
        ''' </summary>
        Function GetSpecialFolder(ByVal GetThis As Integer) As Scripting.Folder
            GetSpecialFolder = Nothing

            Dim LastSlash As Integer
            Dim Folderx As String = " "
            Try
                Select Case (GetThis)
                    ' Finds the Windows folder by cutting the system folder at its last "\": for
                    ' "C:\Windows\System32" InStrRev gives 11, and Remove(10) leaves "C:\Windows".
                    Case 0 '-> Windows Directory (parent of the System Directory)
100:                    Folderx = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
                        ' A host that reports no system folder gets the temp folder (as in case 2).
                        If Folderx = "" Then Folderx = My.Computer.FileSystem.SpecialDirectories.Temp
102:                    LastSlash = InStrRev(Folderx, "\", , CompareMethod.Text)
104:                    If (LastSlash > 0) Then Folderx = Folderx.Remove(LastSlash - 1)

                    Case 1 '-> System Directory
106:                    Folderx = System.Environment.GetFolderPath(Environment.SpecialFolder.System)

                    Case 2 '-> Temp Files Directory
108:                    Folderx = My.Computer.FileSystem.SpecialDirectories.Temp

                    Case 3 '-> Program Files Directory
110:                    Folderx = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
                End Select

                ' Only a non-empty path is wrapped. After an exception the result stays Nothing
                ' once the message box is closed.
                If (Folderx = "") = False Then
112:                GetSpecialFolder = New Scripting.Folder(Folderx)
                End If
            Catch ex As Exception
                MessageBox.Show("Error Detected: " & Err.Description & "in Scripting.GetSpecialFolder At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End Function
    End Class
End Module
