Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Writes manifests into a test's release folder, encrypted the way decryptFile reads them: each
''' byte is raised by the password's next character Xor &amp;H11.
''' </summary>
Public Module Manifest

    Private Const PassWord As String = "#$-AutoPatcher5.6-$#-2F6957F218AFD26F63D51DF32D5EB558"

    ''' <summary>An #Integrity entry; size and MD5 are those of the file as it is now, unless given.</summary>
    Public Function Entry(ByVal Run As SweeperRun, ByVal Name As String, Optional ByVal Size As Integer = -1, Optional ByVal Hash As String = Nothing) As String
        Dim Target As String = Path.Combine(Run.Folder, Name.Replace("\", "/"))
        Dim Data As Byte() = If(File.Exists(Target), File.ReadAllBytes(Target), Array.Empty(Of Byte)())
        If Size < 0 Then Size = Data.Length
        If Hash Is Nothing Then Hash = Convert.ToHexString(MD5.HashData(Data)).ToLower()
        Return "FileName: " & Name & vbCrLf & "FileSize: " & Size & vbCrLf & "FileHash: " & Hash & vbCrLf & vbCrLf
    End Function

    ''' <summary>A manifest's text before encryption, as decryptFile writes it into the temp folder.</summary>
    Public Function PlainManifest(ByVal Title As String, ByVal ParamArray Entries() As String) As String
        Return "#Tags" & vbCrLf & "Name=" & Title & vbCrLf & "Author=Tester" & vbCrLf & "Date=2026" & vbCrLf & "#Integrity" & vbCrLf & String.Concat(Entries)
    End Function

    Public Sub WriteManifest(ByVal Run As SweeperRun, ByVal FileName As String, ByVal Title As String, ByVal ParamArray Entries() As String)
        Dim Plain As Byte() = Encoding.UTF8.GetBytes(PlainManifest(Title, Entries))
        Dim Secret(Plain.Length - 1) As Byte
        For Index As Integer = 0 To Plain.Length - 1
            Secret(Index) = CByte((Plain(Index) + (AscW(PassWord((Index + 1) Mod PassWord.Length)) Xor &H11)) Mod 256)
        Next
        File.WriteAllBytes(Path.Combine(Run.Folder, FileName), Secret)
    End Sub

End Module
