Option Strict Off
Option Explicit On
Friend Class clsINIFile
	'------------------------------------------------------------------------------------------
	'
	'  FILENAME   : clsINIFile.cls
	'
	'------------------------------------------------------------------------------------------
	'
	'  VERSION    : 1.8
	'
	'  SUMMARY    :
	'		Purpose: Interface with Windows API to allow access to ini files
	'		Encapsulation: Reads and writes to INI files
	'
	'------------------------------------------------------------------------------------------
	'  DESCRIPTION:  A class module that provides access to .INI files.
	'				Properties and Methods:
	'				Create(ByVal sFile_as string)
	'				Text(ByVal sSection as string, ByVal sKey as string) as string
	'				Data(ByVal sSection as string, ByVal sKey as string) as short
	'				DeleteSection(ByVal sSection as string)
	'
	'				Create()	Initializes the INI file path and name
	'				Text()		Reads/writes the string. Returns "" if
	'							section or key does not exist.
	'				Data()		Reads/writes the short. Returns -1 if
	'							section or key does not exist.
	'				DeleteSection()	Deletes section/key/value
	'------------------------------------------------------------------------------------------

	' Win32 API declaration
	Private Declare Function GetPrivateProfileInt Lib "kernel32"  Alias "GetPrivateProfileIntA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    ' Win32 API declaration
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ' Win32 API declaration
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    '------------------------------------------------------------------------------------------

	' Declarations for module level variables
	Private sFile As String

	' Sets the name & path of our ini file
    Public Sub Create(ByRef sFile_ As String)
        '------------------------------------------------------------------------------------------
        '	PURPOSE: To create an ini file and prepare it for use
        '
        '	DESCRIPTION:	Construct method.  Passes sFile_ to the
        '					sFile variable
        '
        '------------------------------------------------------------------------------------------
        sFile = sFile_
    End Sub

	' Gets the number value from the ini file and returns it to the calling object
    ' When setting. the value passed should be cast as a short.
    Public Property Data(ByVal sSection_ As String, ByVal sKey_ As String) As Short
        '------------------------------------------------------------------------------------------
        '	PURPOSE: To store or return the number value to the ini file
        '------------------------------------------------------------------------------------------

        Get
            Data = GetPrivateProfileInt(sSection_, sKey_, -1, sFile)
        End Get

        Set(ByVal Value As Short)
            WritePrivateProfileString(sSection_, sKey_, Value, sFile)
        End Set
    End Property

	' Returns a string from the .ini file
	' Pre-condition: sSection_ contains a valid INI section or
	'				 sKey_ contains a valid INI entry
	Public Property Text(ByVal sSection_ As String, ByVal sKey_ As String) As String
		'------------------------------------------------------------------------------------------
		'	PURPOSE: To store or return the string value to the ini file
		'------------------------------------------------------------------------------------------
		Get
			Dim sTemp As String
			Dim nResult As Integer
			
			'Set temp
			sTemp = New String(Chr(0), 255)

			'Get string from the .ini file
			nResult = GetPrivateProfileString(sSection_, sKey_, "", sTemp, Len(sTemp), sFile)
			
			'If result=0 return "" else the desired string
			If nResult = 0 Then
				Text = ""
			Else
				Text = Left(sTemp, InStr(sTemp, Chr(0)) - 1)
			End If
			
		End Get
		Set(ByVal Value As String)
			'Write to the .ini file
            WritePrivateProfileString(sSection_, sKey_, Value, sFile)
		End Set
	End Property

    Public Function DeleteSection(ByRef sSection As String) As Integer
        '------------------------------------------------------------------------------------------
        '  PURPOSE:   To delete a section from the ini file
        '
        '  OUTPUT:    Returns success or failure of the API call
        '
        '  DESCRIPTION:  This function will overwrites everything in the
        '               specified section with null strings, thereby deleting it.
        '				Pre-condition: sSection contains a valid INI section
        '------------------------------------------------------------------------------------------
        Dim nResult As Integer

        'Deletes the section/key/value in the ini file
        nResult = WritePrivateProfileString(sSection, vbNullString, vbNullString, sFile)

        'Returns success or failure
        DeleteSection = nResult

    End Function
End Class
