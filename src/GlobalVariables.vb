Module GlobalVariables
#Region "Form Object Declarations: "

    Public LogVerboseLvl As Verbosity 'This Type Holds Out Severety of Logging

  ''' <summary>
  ''' All is 0, so LogVerboseLvl reads All until set; only Verbose and DebugOnly add the extra form
  ''' messages.
  ''' </summary>
  Public Enum Verbosity
      All
      Verbose
      DebugOnly
    End Enum


  ''' <summary>
  ''' This folder and everything in it is deleted when the form closes.
  ''' </summary>
  Public FSOTemp As Scripting.Folder 'Holds The Current temp Folder
  Public FSOWindows As Scripting.Folder 'Holds The Current Windows Folder
  Public FSOAPDir As Scripting.Folder 'Holds The Current Program Folder
  Public TempFile As Scripting.File 'Holds The File Being Deleted
    Public TempFolder As Scripting.Folder
    Public DelFiles As New Collection 'Collection Files To Delete
    Public ExtraFiles As Boolean 'Boolean Flag To Tell The Code If Extra Files Were Located During Sweeper
    Public MissingFiles As Boolean 'Boolean Flag For missing Files Detected
    Public SizeMissMatch As Boolean 'Boolean Flag For Size MissMatch Errors
    Public MD5MissMatch As Boolean 'Boolean Flag For MD5 Hash MissMatch Errors
    Public ExtraFilesCount As Integer = 0 'Integer Holds The Count Of Extra Files
    Public MissingFilesCount As Integer = 0 'Integer Holds The Count Of Missing Files
    Public SizeMissMatchCount As Integer = 0 'Integer Holds The Count Of Size MissMatches
    Public MD5MissMatchCount As Integer = 0 'Integer Holds The Count Of MD5 Hash MissMatches
    Public FileCount As Integer = 0


#End Region

End Module
