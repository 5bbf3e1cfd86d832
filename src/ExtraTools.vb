#Region "Imports Statements"
Imports System.IO
Imports System.Text
#End Region


Module ExtraTools

#Region "Enumerations and structures"

    'The decrypt types, Used on the CheckDecryptType() function
    Public Enum DecryptType
        V1Decrypt
        V2Decrypt
    End Enum

#End Region

#Region "Binary File Manipulation Functions"


    Private Function UnicodeStringToBytes(ByVal str As String) As Byte()
        Return System.Text.Encoding.Unicode.GetBytes(str)
    End Function

    Public Function AscB(ByVal value As Char) As Byte
        Return Convert.ToByte(value)
    End Function

    Private Sub SaveBinaryArray(ByVal FileName As String, ByRef WriteData() As Byte)
        On Error GoTo ErrHandler

100:    Dim BinFile As Integer = FreeFile()
        ' Binary mode does not shorten an existing file, so an older one is removed first.
        If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
102:    FileOpen(BinFile, FileName, OpenMode.Binary, OpenAccess.Write)


104:    FilePut(BinFile, WriteData)
106:    FileClose(BinFile)
        Exit Sub
ErrHandler:
        MessageBox.Show(Err.Description & vbNewLine & "In ExtraTools.SaveFile At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Err.Raise(Err.Number, , Err.Description)
    End Sub


    Private Function ReadBinaryArray(ByVal Source As String) As Byte()
        On Error GoTo ErrHandler

        Dim buffer() As Byte


        ' Create a pointer to the file that is being read
        Dim FileSrcInfo As FileInfo = New FileInfo(Source)
        Dim FileSrc As FileStream = FileSrcInfo.OpenRead()
        Dim Filelength As Integer = FileSrcInfo.Length
        ReDim buffer(Filelength)

        ' Start reading the data
        Dim bytesread As Integer = FileSrc.Read(buffer, 0, Filelength)

        ' Assign the function it's result
        ReadBinaryArray = buffer

        ' close the file
        FileSrc.Close()
        Exit Function

ErrHandler:
        MessageBox.Show(Err.Description & vbNewLine & "In ExtraTools.SaveFile At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Function

    End Function

    Public Function decryptFile(ByVal Source As String, ByVal Destination As String, ByVal PassWord As String) As Boolean
        On Error GoTo ErrHandler

100:    Dim FileSrcArr() As Byte = ReadBinaryArray(Source)
        ' ReadBinaryArray's buffer holds one byte past the end of the file, which is not written.
        Dim DestiArr(UBound(FileSrcArr) - 1) As Byte
        Dim TotalDiff, i As Long, CharLocal As Integer
        Dim PasswordLength As Long, ByteValue As Integer, PasswordPos As Long
        Dim pwChar As Char

        ' Set the password length
        PasswordLength = Len(PassWord)

        ' Lets do it!!
102:    For i = 1 To UBound(FileSrcArr)
104:        PasswordPos = i Mod PasswordLength
            pwChar = PassWord.Substring(CInt(PasswordPos), 1)
106:        TotalDiff = AscB(pwChar) Xor &H11 ' XOR with hex 11

            ' ByteValue is the result of substracting the original byte array with the total difference.
108:        ByteValue = FileSrcArr(i - 1) - TotalDiff

            ' If we get a lower than 0 we checked how many chars it is missing to get to 255 and add them.
            If ByteValue < 0 Then
110:            CharLocal = 256 - Math.Abs(ByteValue)
            Else
112:            CharLocal = ByteValue
            End If
114:        DestiArr(i - 1) = CharLocal
        Next i

        ' Save the file, we are done here.
120:    SaveBinaryArray(Destination, DestiArr)
        Return True

ErrHandler:
        decryptFile = False
        MessageBox.Show(Err.Description & vbNewLine & "In ExtraTools.decryptFile At Line " & Erl(), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Function

    End Function

#End Region

#Region "File type selection"

    Public Function CheckDecryptType(ByVal Source As String) As DecryptType
        ' Check and return function to now wich decrypt version to be used.
        Dim SourceStream As New StreamReader(Source, Encoding.GetEncoding(1252))
        Dim Readline As String


        Readline = SourceStream.ReadLine
        SourceStream.Close()

        If InStr(Readline, "X" & ChrW(144) & ChrW(177) & ChrW(203) & ChrW(216) & ChrW(8249) & "K" & ChrW(190) & ChrW(198) & ChrW(223) & ChrW(222) & ChrW(177) & ChrW(164)) > 0 Then
            Return DecryptType.V1Decrypt
        End If
        Return DecryptType.V2Decrypt
    End Function

#End Region

End Module
