' Encrypts and decrypts files with Rijndael, using a random password that EncryptFile stores in a
' sidecar file named as the output path plus "s" and that DecryptFile reads back from the input
' path plus "s". Both public methods pass the password to EncryptOrDecryptFile. That method
' derives a key and IV from the password's SHA-512 hash through CreateKey and CreateIV, streams
' the file through a CryptoStream, and returns success as a Boolean. On success EncryptFile
' permanently deletes the source file, and DecryptFile by default deletes both the encrypted file
' and its sidecar.
Imports System.IO
Imports System.Security.Cryptography

Public Class SoldaDex

    Private strFileToEncrypt As String
    Private strFileToDecrypt As String
    Private strOutputEncrypt As String
    Private strOutputDecrypt As String
    ''' <summary>
    ''' These are fields rather than locals so that the general Catch in EncryptOrDecryptFile can
    ''' close whichever streams were opened before the failure.
    ''' </summary>
    Private fsInput As FileStream
    Private fsOutput As FileStream

    Private Function CreateKey(ByVal strPassword As String) As Byte()
        'convert strPassword to an array and store in chPassword
        Dim chPassword As Char() = strPassword.ToCharArray
        Dim bytValue(chPassword.GetUpperBound(0)) As Byte
        Dim bytKey() As Byte
        Dim bytHash() As Byte
        Dim i As Integer

        'ASCII conversion
        For i = 0 To chPassword.GetUpperBound(0)
            ' Asc turns each character into one byte, so the hash input has exactly one byte per
            ' character.
            bytValue(i) = Asc(chPassword(i))
        Next

        'Hash your ASCII password 
        Dim SHA512 As New SHA512Managed()
        'Apply hash algorithm to your ASCII password
        bytHash = SHA512.ComputeHash(bytValue)

        'Resize array, we only sending first 32 bytes for key
        ReDim bytKey(31)
        For i = 0 To 31
            ' SHA-512 yields 64 bytes, and bytes 0 to 31 become a 256-bit key.
            bytKey(i) = bytHash(i)
        Next

        Return bytKey
    End Function

    Private Function CreateIV(ByVal strPassword As String) As Byte()
        'convert strPassword to an array and store in chPassword
        Dim chPassword As Char() = strPassword.ToCharArray
        Dim bytValue(chPassword.GetUpperBound(0)) As Byte
        Dim bytIV() As Byte
        Dim bytHash() As Byte
        Dim i As Integer

        For i = 0 To chPassword.GetUpperBound(0)
            bytValue(i) = Asc(chPassword(i))
        Next

        Dim SHA512 As New SHA512Managed()
        'We need hash for IV also
        bytHash = SHA512.ComputeHash(bytValue)

        ReDim bytIV(15)
        'We need last 16 bytes of hash for IV (beginning from byte 32 to byte 47)
        For i = 32 To 47
            ' Bytes 32 to 47 of the same hash give the 16-byte IV, so the key and IV never share
            ' bytes.
            bytIV(i - 32) = bytHash(i)
        Next

        Return bytIV
    End Function

    Private Shared Function NextSecure(ByVal rng As RandomNumberGenerator, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Dim bytData(3) As Byte
        rng.GetBytes(bytData)
        ' Four random bytes read as an unsigned value, taken modulo the range width, give a result
        ' from minValue up to maxValue minus one. For example, (5, 10) yields 5 to 9.
        Return minValue + CInt(BitConverter.ToUInt32(bytData, 0) Mod CUInt(maxValue - minValue))
    End Function

    Private Shared Function GenerateKey() As String
        Dim objRng As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim intValue As Integer
        Dim intX As Integer
        Dim strKey As String = ""

        intValue = NextSecure(objRng, 5, 10)
        ' The loop bound is evaluated once, so reusing intValue inside the loop does not change
        ' the count. A first draw of 7 gives 8 passes and a 24-character password.
        For intX = 0 To intValue
            ' Each pass appends one uppercase letter A to Z, one lowercase letter a to z and one
            ' digit 1 to 9.
            intValue = NextSecure(objRng, 65, 91)
            strKey = strKey & Chr(intValue)
            intValue = NextSecure(objRng, 97, 123)
            strKey = strKey & Chr(intValue)
            intValue = NextSecure(objRng, 49, 58)
            strKey = strKey & Chr(intValue)
        Next

        Return strKey
    End Function

    Private Function EncryptOrDecryptFile(ByVal strInputFile As String, ByVal strOutputFile As String, ByVal sPassword As String, ByVal Direction As eCryptoAction) As Boolean
        Try

            Dim bytKey() As Byte = CreateKey(sPassword)
            Dim bytIV() As Byte = CreateIV(sPassword)

            fsInput = New FileStream(strInputFile, FileMode.Open, FileAccess.Read)
            fsOutput = New FileStream(strOutputFile, FileMode.OpenOrCreate, FileAccess.Write)
            ' OpenOrCreate does not truncate an existing file, so SetLength(0) prevents leftover
            ' bytes from trailing the new output.
            fsOutput.SetLength(0)

            'read and write in blocks of 4K
            Dim intBytesRead As Integer
            Dim bytBuffer(4096) As Byte
            Dim lngBytesProcessed As Long = 0
            Dim lngFileLength As Long = fsInput.Length
            Dim objAes As New RijndaelManaged()

            Dim objCryptoStream As CryptoStream

            Select Case Direction
                Case eCryptoAction.ActionEncrypt
                    objCryptoStream = New CryptoStream(fsOutput, objAes.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)
                Case eCryptoAction.ActionDecrypt
                    objCryptoStream = New CryptoStream(fsOutput, objAes.CreateDecryptor(bytKey, bytIV), CryptoStreamMode.Write)
            End Select

            While lngBytesProcessed < lngFileLength
                ' At most 4096 bytes are read per pass, even though the buffer holds 4097.
                intBytesRead = fsInput.Read(bytBuffer, 0, 4096)
                objCryptoStream.Write(bytBuffer, 0, intBytesRead)
                lngBytesProcessed = lngBytesProcessed + intBytesRead
            End While

            '***************************
            'Finish writing to the stream
            '***************************
            objCryptoStream.Close()
            fsInput.Close()
            fsOutput.Close()

            '***************************
            'Delete both if you don't want file other wise delete in EncryptFile Function
            '***************************    
            If Direction = eCryptoAction.ActionEncrypt AndAlso strFileToEncrypt IsNot Nothing Then
                Dim fi As New FileInfo(strFileToEncrypt)
                fi.Delete()
            End If

            If Direction = eCryptoAction.ActionDecrypt AndAlso strFileToDecrypt IsNot Nothing Then
                Dim fi As New FileInfo(strFileToDecrypt)
                fi.Delete()
            End If

            Return True

        Catch When Err.Number = 53
            MsgBox("Please check to make sure the path and filename " & _
                   "are correct and if the file exists.", MsgBoxStyle.Exclamation, _
                   "Invalid Path or Filename")
            Return False

        Catch ex As Exception
            If fsInput IsNot Nothing Then fsInput.Close()
            If fsOutput IsNot Nothing Then fsOutput.Close()
            Return False
        End Try
    End Function

    Public Function EncryptFile(ByVal strFilePath As String, ByVal strOutputPath As String) As Boolean
        '*****************************************
        'Save key in anywhere you want i save in saparate file
        '*****************************************
        Dim strPwd As String = GenerateKey()
        ' The password is written before encryption is attempted, next to the encrypted output.
        My.Computer.FileSystem.WriteAllText(strOutputPath & "s", strPwd, False)

        If Not EncryptOrDecryptFile(strFilePath, strOutputPath, strPwd, eCryptoAction.ActionEncrypt) Then Return False

        '****************
        'Delete original file if you don't want
        '****************

        My.Computer.FileSystem.DeleteFile(strFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        Return True

    End Function

    Public Function DecryptFile(ByVal strFilePath As String, ByVal strOutputPath As String, Optional ByVal bolClear As Boolean = True) As Boolean
        ' This matches EncryptFile's naming, where the sidecar sits beside the encrypted file with
        ' "s" appended.
        Dim strPwd As String = My.Computer.FileSystem.ReadAllText(strFilePath & "s")
        If Not EncryptOrDecryptFile(strFilePath, strOutputPath, strPwd, eCryptoAction.ActionDecrypt) Then Return False

        If bolClear = True Then
            ' With bolClear left at True, the sidecar and the encrypted input are both removed
            ' once decryption succeeds.
            My.Computer.FileSystem.DeleteFile(strFilePath & "s", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            My.Computer.FileSystem.DeleteFile(strFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        End If
        Return True

    End Function

    Private Enum eCryptoAction
        ActionEncrypt = 1
        ActionDecrypt = 2
    End Enum

End Class
