Imports System.IO

''' <summary>
''' Tests EncryptDecrypt's TripleDES round trips for files and strings, its progress events and its
''' error numbers, including an Abort in the middle of a file. xUnit creates a new instance for each
''' test, so each test gets its own temp folder, a key from CreateSecretKey and an initialization
''' vector from CreateInitializationVector. A handler added in one test does not carry over into
''' another.
''' </summary>
Public Class EncryptDecryptTests
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Crypter As New EncryptDecrypt
    Private ReadOnly SecretKey As String = Crypter.CreateSecretKey()
    Private ReadOnly InitializationVector As String = Crypter.CreateInitializationVector()

    <Fact>
    Public Sub EncryptsAndDecryptsAFileLargerThanTheBuffer()
        ' The upper bound is inclusive, so the array holds 600001 random bytes, enough for more
        ' than four progress steps.
        Dim Content(600000) As Byte
        Random.Shared.NextBytes(Content)
        File.WriteAllBytes(Path.Combine(Folder, "clear.bin"), Content)
        Dim ProgressChanges As Integer
        AddHandler Crypter.ProgressChangedEvent, Sub() ProgressChanges += 1

        Assert.True(Crypter.EncryptTripleDESFromFile(Path.Combine(Folder, "clear.bin"), Path.Combine(Folder, "secret.bin"), SecretKey, InitializationVector))
        ' The ciphertext must differ from the plaintext.
        Assert.NotEqual(Content, File.ReadAllBytes(Path.Combine(Folder, "secret.bin")))
        Assert.True(Crypter.DecryptTripleDESFromFile(Path.Combine(Folder, "secret.bin"), Path.Combine(Folder, "back.bin"), SecretKey, InitializationVector))

        Assert.Equal(Content, File.ReadAllBytes(Path.Combine(Folder, "back.bin")))
        ' After the decrypt, its total and processed counts match.
        Assert.Equal(Crypter.BytesTotal, Crypter.BytesProcessed)
        ' The handler was added before both calls, so it counts the steps of the encrypt and of
        ' the decrypt.
        Assert.True(ProgressChanges > 4)
    End Sub

    <Fact>
    Public Sub EncryptsAndDecryptsAString()
        Dim Encrypted As String = Crypter.EncryptTripleDESFromString("Grüße, 世界", SecretKey, InitializationVector)
        Assert.NotEqual("", Encrypted)
        ' Neither encrypting nor decrypting may put the plaintext into LogData.
        Assert.DoesNotContain("Grüße", Crypter.LogData)
        ' Non-ASCII text must round-trip through the string methods unchanged.
        Assert.Equal("Grüße, 世界", Crypter.DecryptTripleDESFromString(Encrypted, SecretKey, InitializationVector))
        Assert.DoesNotContain("Grüße", Crypter.LogData)
    End Sub

    <Fact>
    Public Sub ReportsAnExistingDestinationABadKeyAndAnAbort()
        File.WriteAllText(Path.Combine(Folder, "clear.txt"), "clear")
        File.WriteAllText(Path.Combine(Folder, "exists.txt"), "")
        ' An existing destination is refused with 1007, even when it is empty.
        Assert.False(Crypter.EncryptTripleDESFromFile(Path.Combine(Folder, "clear.txt"), Path.Combine(Folder, "exists.txt"), SecretKey, InitializationVector))
        Assert.Equal(1007, Crypter.ErrorNumber)
        ' A key that is not Base64 makes the file methods fail with 1009.
        Assert.False(Crypter.EncryptTripleDESFromFile(Path.Combine(Folder, "clear.txt"), Path.Combine(Folder, "badkey.bin"), "not base64!", InitializationVector))
        Assert.Equal(1009, Crypter.ErrorNumber)
        ' Five bytes are no whole TripleDES block, so decrypting them fails at the end.
        Assert.False(Crypter.DecryptTripleDESFromFile(Path.Combine(Folder, "clear.txt"), Path.Combine(Folder, "garbled.txt"), SecretKey, InitializationVector))
        Assert.Equal(1009, Crypter.ErrorNumber)
        ' So does decrypting with another key, whose last block fails its padding check.
        Assert.True(Crypter.EncryptTripleDESFromFile(Path.Combine(Folder, "clear.txt"), Path.Combine(Folder, "secret.txt"), "AQIDBAUGBwgJCgsMDQ4PEBESExQVFhcY", "AAAAAAAAAAA="))
        Assert.False(Crypter.DecryptTripleDESFromFile(Path.Combine(Folder, "secret.txt"), Path.Combine(Folder, "wrongkey.txt"), "AgMEBQYHCAkKCwwNDg8QERITFBUWFxgZ", "AAAAAAAAAAA="))
        Assert.Equal(1009, Crypter.ErrorNumber)

        ' The string methods return an empty string on failure and report their own numbers, 1151
        ' and 1161.
        Assert.Equal("", Crypter.EncryptTripleDESFromString("clear", "not base64!", InitializationVector))
        Assert.Equal(1151, Crypter.ErrorNumber)
        Assert.Equal("", Crypter.DecryptTripleDESFromString("AAAAAAAAAAA=", "not base64!", InitializationVector))
        Assert.Equal(1161, Crypter.ErrorNumber)

        File.WriteAllBytes(Path.Combine(Folder, "large.bin"), New Byte(600000) {})
        ' The handler aborts at the first progress step.
        AddHandler Crypter.ProgressChangedEvent, Sub() Crypter.Abort()
        Assert.False(Crypter.EncryptTripleDESFromFile(Path.Combine(Folder, "large.bin"), Path.Combine(Folder, "aborted.bin"), SecretKey, InitializationVector))
        Assert.Equal(1008, Crypter.ErrorNumber)
        ' An aborted encrypt leaves no destination file behind.
        Assert.False(File.Exists(Path.Combine(Folder, "aborted.bin")))
    End Sub
End Class
