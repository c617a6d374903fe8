' Tests SoldaDex file encryption in a fresh temporary directory for each test. The constructor
' writes seeded random bytes to "plain" and encrypts them to "enc" before each test. Dispose
' deletes the directory and everything in it.
Imports System.IO
Imports Xunit

Public Class SoldaDexTests
    Implements IDisposable

    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Upper bound 9999 gives 10,000 bytes.
    ''' </summary>
    Private ReadOnly bytPlain(9999) As Byte
    Private ReadOnly bolEncrypted As Boolean

    Public Sub New()
        Directory.CreateDirectory(strDir)
        ' Seed 7 yields identical data every run.
        Call New Random(7).NextBytes(bytPlain)
        File.WriteAllBytes(InDir("plain"), bytPlain)
        ' Kept so a test can assert the constructor's encryption succeeded.
        bolEncrypted = New SoldaDex().EncryptFile(InDir("plain"), InDir("enc"))
    End Sub

    Private Function InDir(ByVal strName As String) As String
        Return Path.Combine(strDir, strName)
    End Function

    <Fact>
    Public Sub EncryptFileReplacesTheOriginalAndSavesTheKeyBesideTheOutput()
        Assert.True(bolEncrypted)
        Assert.False(File.Exists(InDir("plain")))
        Assert.NotEqual(bytPlain, File.ReadAllBytes(InDir("enc")))
        ' The key sits at the output path plus "s", as six to ten letter-letter-digit triples.
        Assert.Matches("^([A-Z][a-z][1-9]){6,10}$", File.ReadAllText(InDir("encs")))
    End Sub

    <Fact>
    Public Sub DecryptFileRestoresTheBytesAndClearsTheEncryptedFileAndKey()
        Assert.True(New SoldaDex().DecryptFile(InDir("enc"), InDir("out")))
        Assert.Equal(bytPlain, File.ReadAllBytes(InDir("out")))
        Assert.False(File.Exists(InDir("enc")))
        Assert.False(File.Exists(InDir("encs")))
    End Sub

    <Fact>
    Public Sub DecryptFileWithoutClearKeepsTheEncryptedFileAndKey()
        Assert.True(New SoldaDex().DecryptFile(InDir("enc"), InDir("out"), False))
        Assert.Equal(bytPlain, File.ReadAllBytes(InDir("out")))
        Assert.True(File.Exists(InDir("enc")))
        Assert.True(File.Exists(InDir("encs")))
    End Sub

    <Fact>
    Public Sub EncryptFileThatFailsKeepsTheOriginal()
        File.WriteAllBytes(InDir("plain"), bytPlain)
        Directory.CreateDirectory(InDir("folder"))
        ' The output path is a directory, so encryption fails.
        Assert.False(New SoldaDex().EncryptFile(InDir("plain"), InDir("folder")))
        Assert.Equal(bytPlain, File.ReadAllBytes(InDir("plain")))
    End Sub

    <Fact>
    Public Sub DecryptFileThatFailsKeepsTheEncryptedFileAndKey()
        ' The "encs" key from the constructor remains, but "enc" no longer holds ciphertext.
        File.WriteAllText(InDir("enc"), "not encrypted")
        Assert.False(New SoldaDex().DecryptFile(InDir("enc"), InDir("out")))
        Assert.True(File.Exists(InDir("enc")))
        Assert.True(File.Exists(InDir("encs")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strDir, True)
    End Sub
End Class
