''' <summary>
''' GetFileMD5HashCode is the only public entry; everything else serves it.
''' </summary>
Module HashModule


#Region " MD5-Function "


' MD5 file hashing functions, built on the Windows CryptoAPI.

Private Const FORMAT_MESSAGE_ALLOCATE_BUFFER As UInteger = &H100
Private Const FORMAT_MESSAGE_FROM_SYSTEM As UInteger = &H1000
Private Const LANG_NEUTRAL As UInteger = &H0
Private Const SUBLANG_DEFAULT As UInteger = &H1
Private Const MS_DEF_PROV = "Microsoft Base Cryptographic Provider v1.0"
Private Const CRYPT_NEWKEYSET As Integer = 8
''' <summary>
''' Set by GetFileMD5HashCode on each call before HashFile reads it, so all hashing shares one chunk
''' size at a time.
''' </summary>
Private mlngReadChunkSize As Integer
Private mhCryptProv As Integer
Private mhCryptHash As Integer
Private Const PROV_RSA_FULL = 1
''' <summary>
''' Worked value: 4 * 8192 = 32768, so CALG_MD5 = 32768 Or 0 Or 3 = 32771 (&amp;H8003).
''' </summary>
Private Const ALG_CLASS_HASH = (4 * 8192)
Private Const ALG_TYPE_ANY = 0
Private Const ALG_SID_MD5 = 3
Private Const CALG_MD5 = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
Private Const HP_HASHVAL As Integer = &H2

'   External function calls to Various WinAPI Libraries like
'   the Advanced WinAPI Library (crypto) and the error library

Private Declare Function GetLastError Lib "kernel32" () As Long 'Grabs The Error Code
Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" _
        (ByVal dwFlags As Long, ByVal lpSource As IntPtr, _
        ByVal dwMessageId As Long, ByVal dwLanguageId As Long, _
        ByVal lpBuffer As String, ByVal nSize As Long, _
        ByVal Arguments As Long) As Long 'Translates The Error Code To English
Private Declare Function CryptAcquireContext Lib "AdvAPI32.dll" _
        Alias "CryptAcquireContextA" (ByRef phProv As IntPtr, _
        ByVal pszContainer As String, ByVal pszProvider As String, _
        ByVal dwProvType As UInt32, ByVal dwFlags As UInt32) As Boolean
Private Declare Function CryptReleaseContext Lib "AdvAPI32.dll" _
        (ByVal hProv As IntPtr, ByVal dwFlags As UInt32) As Boolean
Private Declare Function CryptCreateHash Lib "AdvAPI32.dll" _
        (ByVal hProv As IntPtr, ByVal Algid As Int32, _
        ByVal hKey As IntPtr, ByVal dwFlags As UInt32, _
        ByRef phHash As IntPtr) As Boolean
Private Declare Function CryptDestroyHash Lib "AdvAPI32.dll" _
         (ByVal hHash As IntPtr) As Boolean
Private Declare Function CryptHashData Lib "AdvAPI32.dll" _
        (ByVal hHash As IntPtr, ByVal pbData() As Byte, _
        ByVal dwDataLen As Int32, ByVal dwFlags As UInt32) As Boolean
Private Declare Function CryptGetHashParam Lib "AdvAPI32.dll" _
        (ByVal hHash As IntPtr, ByVal dwParm As UInt32, ByVal pbData() As Byte, _
        ByRef pdwDataLen As Int32, ByVal dwFlags As UInt32) As Boolean

Private MAX_HASH As Integer = 32

''' <summary>
''' On failure the message is shown and the still-zero handle is returned instead of an exception.
''' </summary>
Private Function AcquireDefaultContext() As IntPtr
    Dim hProvider As New IntPtr
    Dim sExcept As String 'Holds the current error message
    sExcept = Space(200) 'Format The Error Message
    Try
        If CryptAcquireContext(hProvider, Nothing, MS_DEF_PROV, PROV_RSA_FULL, 0) = False Then
            Dim lngERR As UInteger = GetLastError
            ' The message text comes from the first failed attempt and is reused if the retry also
            ' fails.
            FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, 0, lngERR, LANG_NEUTRAL, sExcept, 200, 0)
            'Since we did not specify CRYPT_NEWKEYSET, we will assume that failure
            'means that the key container does not yet exist.  Therefore, try again to
            'acquire the context, this time creating the new keyset!
            If CryptAcquireContext(hProvider, Nothing, MS_DEF_PROV, PROV_RSA_FULL, CRYPT_NEWKEYSET) = False Then
                Throw New Exception("Could not access default keyset or create new default keyset Message: " & sExcept)
            End If
        End If
    Catch myE As Exception
        MessageBox.Show(myE.Message & vbCrLf & "In HashModule.AcquireDefaultContext At Line " & Erl(), _
        "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try
    Return hProvider
End Function

Private Sub ManagedHashFile(ByRef inFile As String, ByRef outHash As Byte())
    Dim lngNumBytesHashed As Integer
    Dim temphash() As Byte
    Dim hFileNumber As Short
    hFileNumber = FreeFile()
    FileOpen(hFileNumber, inFile, OpenMode.Binary)
    Dim FileData(mlngReadChunkSize - 1) As Byte
    Dim hProvider As New IntPtr
    hProvider = AcquireDefaultContext() ' Acquire our default key context
    temphash = ManagedComputeHash(hProvider, FileData, lngNumBytesHashed)
End Sub

''' <summary>
''' Hashes the whole array in a single CryptHashData call; the caller owns the provider handle.
''' </summary>
Private Function ManagedComputeHash(ByVal in_hProvider As IntPtr, _
                              ByVal inDataToHash() As Byte, ByRef out_NumHashBytes As Integer) As Byte()
    ' result(MAX_HASH) has indexes 0 to 32, 33 bytes, more than the 16 an MD5 value needs.
    Dim result(MAX_HASH) As Byte
    out_NumHashBytes = MAX_HASH
    Dim hHash As New IntPtr
    Try
100:
        'Step 3.  Create a hash object to hold the hash we will need to create
        If CryptCreateHash(in_hProvider, CALG_MD5, IntPtr.Zero, _
            0, hHash) = False Then
            Throw New Exception("Could Not Create a Hash Object!")
        End If

        'Step 4.  Add the data in the byte array to the hash we just created
        'Note:  CryptHashData can be called as many times as needed to add a
        'consecutive stream of data to the hash.  If you have all the data at hand when
        'decided to hash, then you can just call CryptHashData once to add all the data
        'to the hash.
200:
        If CryptHashData(hHash, inDataToHash, inDataToHash.Length, 0) = False Then
            Throw New Exception("Failure while hashing password bytes!")
        End If

        'Step 5.  Now that we have added the data to the hash, retrieve the hash bytes
        'into our provided "result" byte array.  The "result" array MUST be large 
        'enough to hold the hash value being requested, otherwise there will be a 
        'buffer overwrite error (which is very dangerous).
300:
        If CryptGetHashParam(hHash, HP_HASHVAL, result, out_NumHashBytes, 0) = False Then
            Throw New Exception("Failure when retireveing hash bytes with CryptGetHashParam")
        End If

    Catch myE As Exception

        ' After a failure the message is shown and the zero-filled buffer is still returned.
        MessageBox.Show(myE.Message & vbCrLf & "In HashModule.ManagedComputeHash At Line " & Erl(), _
        "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    Finally
        'Step 6.  Before exiting the client block we just created, destroy the hash
        'object in memory so that it doesn't create a memory leak.
        CryptDestroyHash(hHash)

        'Note:  The crypto context is not released here.  It was provided by the
        'caller, who may still be needing it after we exit this block.
    End Try
    Return result
End Function

''' <summary>
''' Returns the hash length in bytes, 16 for MD5, or 0 when no hash was produced; outHash is set
''' only on success.
''' </summary>
Private Function HashFile(ByRef inFile As String, ByRef outHash() As Byte) As Integer

    Dim lngNumBytesHashed As Integer 'Holds The Number Of Bytes In The Hash Value
    Dim lngBytesRemaining As Integer 'Holds The Number Of Bytes Remaining To Be hashed
    Dim lngReQSize As Integer 'Holds The Current Request Size of The Number Of Bytes To Hash In This Loop Interval
    Dim strProc As String 'Procedure/Module Name
    Dim strStep As String 'Specific action we are trying to achieve
    Dim hFileNumber As Short 'Current Hashed File
    Dim FileData() As Byte 'Current File

    Dim hProvider As IntPtr 'Crypto Context Handle
    Dim hHash As IntPtr 'Hash Object Handle

    HashFile = 0

    Try
100:
    strProc = "HashModule.HashFile()"
102:
    'Try To Get A Files Hash
    strStep = "Trying To Get A Files Hash."
104:
        hFileNumber = FreeFile()

106:
        FileOpen(hFileNumber, inFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, _
                 -1)

108:
        ' The buffer size decides how many bytes each FileGet reads, so it must equal the chunk
        ' size before the loop.
        ReDim FileData(mlngReadChunkSize - 1)

        'Step 2.  Obtain a crypto context for which we will create the hash.  This
        'is just a session state object that links together session information,
        'a cryptographic provider, and a key container having the specified properties.
        'your application will want to keep one context for each key container it
        'needs to use.  It is intended to be long-living during your application, and
        'it ideal that you keep the context open after you are finished.
        '
        'In this example, we are just creating one context for the purposes of the
        'demonstration.
110:
        If CryptAcquireContext(hProvider, "", MS_DEF_PROV, PROV_RSA_FULL, 0) = False Then
            'Since we did not specify CRYPT_NEWKEYSET, we will assume that failure
            'means that the key container does not yet exist.  Therefore, try again to
            'acquire the context, this time creating the new keyset!
112:
            If CryptAcquireContext(hProvider, Nothing, MS_DEF_PROV, PROV_RSA_FULL, CRYPT_NEWKEYSET) = False Then
114:
                FileClose(hFileNumber)
116:
                Err.Raise(1, strProc, "Failed to acquire cryptographic context")
                GoTo Done
            End If
        End If

        'Step 3.  Create a hash object to hold the hash we will need to create
118:
        If CryptCreateHash(hProvider, CALG_MD5, 0, 0, hHash) Then

            'Step 4.  Add the data in the above bytes to the hash we just created
            'Note:  CryptHashData can be called as many times as needed to add a
            'consecutive stream of data to the hash.  If you have all the data at hand when
            'decided to hash, then you can just call CryptHashData once to add all the data
            'to the hash.

120:
            ' A zero-length file makes one pass with an empty buffer, which yields the hash of no
            ' data.
            lngBytesRemaining = LOF(hFileNumber)
122:
            lngReQSize = mlngReadChunkSize
            Do
124:
                ' The last pass shrinks the buffer to exactly the bytes left, e.g. a 2500-byte
                ' file with 1024 chunks reads 1024, 1024, then 452.
                If lngBytesRemaining < mlngReadChunkSize Then
126:
                    ReDim FileData(lngBytesRemaining - 1)
128:
                    lngReQSize = lngBytesRemaining
                End If

130:
                FileGet(hFileNumber, FileData)

132:
                ' Each pass subtracts the request size from the bytes left, so callers pass a
                ' positive chunk size.
                If CryptHashData(hHash, FileData, lngReQSize, 0) = 0 Then
134:
136:
                    CryptDestroyHash(hHash)
138:
                    CryptReleaseContext(hProvider, 0)
                    FileClose(hFileNumber)
                    Err.Raise(2, strProc, "Can NOT Add this data to the hash")
140:
                    Exit Function
                End If

142:
                'Subtract what we just hash amd see what we got left
                lngBytesRemaining = lngBytesRemaining - lngReQSize
            Loop While lngBytesRemaining > 0

            'Step 5.  Done adding data to hash, so now, grab the hash value by passing
            'the call Nothing for the output array.  This allows the call to tell us
            'how big the hash will be before we actually try to get it back; in this
            'case it will be 16 bytes for the MD5 algorithim that we are using

            lngNumBytesHashed = 0
144:
            If CryptGetHashParam(hHash, HP_HASHVAL, Nothing, lngNumBytesHashed, 0) Then
146:
                ' The file buffer is no longer needed after the loop and is reused to receive the
                ' hash bytes.
                ReDim FileData(lngNumBytesHashed - 1)
148:
                If CryptGetHashParam(hHash, HP_HASHVAL, FileData, lngNumBytesHashed, 0) Then
150:
                    'The run time library function "CopyArray" copies a dynamic array from a
                    'source array to a destination variable.  Unlike the CopyMemory API, CopyArray
                    'will update the size of the destination array if it was previously a
                    'dynamic array and needs to be changed.
                    '
                    'Just make sure you dim outHash as a Dynamic array variable
                    '(myArray() as Byte), otherwise, CopyArray will fail.
                    HashFile = lngNumBytesHashed
152:
                    outHash = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(FileData)
                End If
            End If

            'We no longer need the hash so destroy it and release the crypto context
154:
            'Step 6.  Cleanup
            CryptDestroyHash(hHash)
156:
            CryptReleaseContext(hProvider, 0)
        Else
158:
            'We no longer need the context, so release it
            CryptReleaseContext(hProvider, 0)
            FileClose(hFileNumber)
            Err.Raise(3, strProc, "Can NOT Create new MD5 hash")
        End If
160:
        FileClose(hFileNumber)
        FileData = Nothing

    Catch myE As Exception

    logMessage("Error Detected: " & myE.Message & " In HashModule.HashFile At Line " & Erl(), False)
    Call MessageBox.Show(myE.Message & vbCrLf & "In HashModule.HashFile At Line " & Erl(), _
    "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    End Try

Done:
End Function

''' <summary>
''' Returns uppercase hex, two characters per hash byte, or an empty string when HashFile reports
''' zero bytes.
''' </summary>
Public Function GetFileMD5HashCode(ByRef inFile As String, Optional ByVal lngReadChunkSize As Integer = 1024) As String
   
    ' Valid inFile Formats Are: any full or unc path designation.

    Dim strFileMD5Hash As String = "" 'Holds The Current Files Final MD5 Hash Result
    Dim bteFileMD5Hash() As Byte = Nothing 'Holdes The Current File Hash
    Dim lngHashSize As Integer = 0 'Holds The Current File Hash Size
    Dim lngLoop As Integer = 0 'Normal Loop Counter
    Dim strProc As String 'Procedure/Module Name
    Dim strStep As String 'Specific action we are trying to achieve
    Dim myERNum As Integer 'Holds The Current runtime Error Code

100:
    strProc = "HashModule.GetFileMD5HashCode()"
102:
    'Try To Get A Files Hash
    strStep = "Trying To Get A Files Hash."
104:
    ' Stored in module state because HashFile takes no chunk size argument.
    mlngReadChunkSize = lngReadChunkSize

    Try

106:
        lngHashSize = HashFile(inFile, bteFileMD5Hash)

108:
        If lngHashSize > 0 Then

            'Hex drops the leading zero of low byte values,
            'so each byte gets a two character slot prefilled with "0".
110:
            ' For a 16-byte MD5 the string starts as 32 zeros.
            strFileMD5Hash = New String("0", lngHashSize * 2)

112:
            For lngLoop = 0 To lngHashSize - 1
114:
                ' Mid is 1-based: byte i fills characters 2i+1 and 2i+2, e.g. byte 3 fills
                ' characters 7 and 8.
                If bteFileMD5Hash(lngLoop) < 16 Then
116:
                    ' Worked example: &H0A gives Hex "A", written into the second slot character
                    ' to form "0A".
                    Mid(strFileMD5Hash, lngLoop * 2 + 2, 1) = Hex(bteFileMD5Hash(lngLoop))
                Else
118:
                    ' Bytes 16 and above always give two hex digits, e.g. &HF3 gives "F3".
                    Mid(strFileMD5Hash, lngLoop * 2 + 1, 2) = Hex(bteFileMD5Hash(lngLoop))
                End If
            Next
        End If

    Catch myE As Exception

        Dim strError As String = "Error Detected: " & myE.Message & " In HashModule.GetFileMD5HashCode At Line " & Erl()
        logMessage(strError, False)
        ' Every error is logged above; only numbers outside 393, 326 and 359 also raise a message
        ' box.
        myERNum = Err.Number
        'Select Case Error Code

        Select Case myERNum

            Case 393
                'Do Nothing

            Case 326, 359
                'Do Nothing


            Case Else

                'Isn't One of the errors in the list, So Show The Message
                Call MessageBox.Show(myE.Message & vbCrLf & "In HashModule.GetFileMD5HashCode At Line " & Erl(), _
                "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Select

    End Try

    bteFileMD5Hash = Nothing
    Return strFileMD5Hash

End Function

#End Region

End Module
