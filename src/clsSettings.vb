Friend Class clsSettings
	'------------------------------------------------------------------------------------------
	'
	' FILENAME	:  clsSettings.cls
	'
	'------------------------------------------------------------------------------------------
	'
	' VERSION	:  1.0
	'
	' SUMMARY	:  This class is used to store program settings
	' ENCAPSULATION:  Only contains logic to store program settings
	'
	'------------------------------------------------------------------------------------------

	' Declarations for module level variables

	Private blnSweeping As Boolean
    Private blnTesting As Boolean

    Private intFormWidth As Integer
    Private intFormHeight As Integer

	Private bLoaded As Boolean
	
	' SEE INIFile class
    Public Sub LoadSettings()
        '------------------------------------------------------------------------------------------
        '	PURPOSE: To load all the settings
        '------------------------------------------------------------------------------------------
        On Error GoTo clsSettings_LoadSettings_Error

        Dim ini As clsINIFile
        Dim fso As Scripting.FileSystemObject
        Dim strTesting As String
        Dim strFormWidth As String
        Dim strFormHeight As String

100:    fso = New Scripting.FileSystemObject

102:    ini = New clsINIFile

        strTesting = ""

        strFormWidth = ""
        strFormHeight = ""

        ' 	See if we have an ini file
104:    If fso.FileExists(IniPath) = False Then
            bLoaded = False

        Else

            ' 		Set our ini file manager
106:        ini.Create(IniPath)

            ' 		Get the values that we're looking for
108:        strTesting = Trim$(ini.Text("General", "SweeperTesting"))
            Testing = (strTesting = "1")

110:        strFormWidth = Trim$(ini.Text("Form", "SweepFormWidth"))
112:        strFormHeight = Trim$(ini.Text("Form", "SweepFormHeight"))

        End If

        'Apply the form settings
115:    FormWidth = 630
116:    If strFormWidth <> "" Then
118:        If IsNumeric(strFormWidth) Then
120:            FormWidth = CShort(strFormWidth)
            End If
        End If

122:    FormHeight = 217
124:    If strFormHeight <> "" Then
126:        If IsNumeric(strFormHeight) Then
128:            FormHeight = CShort(strFormHeight)
            End If
        End If

        bLoaded = fso.FileExists(IniPath)

        Exit Sub

clsSettings_LoadSettings_Error:

        MessageBox.Show("Error Detected In clsSettings.LoadSettings() At Line " & Erl() & ". Message: " & Err.Description, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Exit Sub

    End Sub

	' SEE INIFile class
	Public Sub SaveSettings()
		'------------------------------------------------------------------------------------------
		'	PURPOSE: To save all the settings
		'------------------------------------------------------------------------------------------
        Dim ini As clsINIFile

		ini = New clsINIFile
		
		'Set the ini path
        ini.Create(IniPath)

        'Save the Sweeper's testing flag
        If Testing = True Then ini.Text("General", "SweeperTesting") = "1"


        'Save the current form width
        ini.Text("Form", "SweepFormWidth") = CStr(FormWidth)
        ini.Text("Form", "SweepFormHeight") = CStr(FormHeight)

    End Sub

	' Gets path to our settings file
    Public ReadOnly Property IniPath() As String
        '------------------------------------------------------------------------------------------
        '	PURPOSE: To determine where our ini file will be stored
        '------------------------------------------------------------------------------------------
        Get
            Dim fso As New Scripting.FileSystemObject
            IniPath = fso.BuildPath(My.Application.Info.DirectoryPath, "Autopatcher.ini")
        End Get
    End Property
	
	' Gets or sets the form width
    Public Property FormWidth() As Integer
        '------------------------------------------------------------------------------------------
        '	PURPOSE: Sets/returns the width of the form
        '------------------------------------------------------------------------------------------
        Get
            Return intFormWidth
        End Get
        Set(ByVal value As Integer)
            intFormWidth = value
        End Set
	End Property

    Public Property FormHeight() As Integer
        '------------------------------------------------------------------------------------------
        '	PURPOSE: Sets/returns the height of the form
        '------------------------------------------------------------------------------------------
        Get
            Return intFormHeight
        End Get
        Set(ByVal value As Integer)
            intFormHeight = value
        End Set
    End Property

	Public Property Sweeper() As Boolean
		'------------------------------------------------------------------------------------------
		'	PURPOSE: Sets/returns the flag for mines are being swept or not
		'------------------------------------------------------------------------------------------
		Get
			Return blnSweeping
		End Get
		Set(ByVal Value As Boolean)
			blnSweeping = Value
		End Set
	End Property

	Public Property Testing() As Boolean
		'------------------------------------------------------------------------------------------
		'	PURPOSE: Sets/returns the flag for mines are being tested
		'------------------------------------------------------------------------------------------
		Get
			Return blnTesting
		End Get
		Set(ByVal Value As Boolean)
			blnTesting = Value
		End Set
	End Property


    ' Gets load status
	Public ReadOnly Property Loaded() As Boolean
		'------------------------------------------------------------------------------------------
		'	PURPOSE: Returns whether the settings were loaded
		'------------------------------------------------------------------------------------------
		Get
			Loaded = bLoaded
		End Get
	End Property
End Class
