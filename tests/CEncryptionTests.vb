''' <summary>
''' Unit tests check that CEncryption can be created by its ProgId, by New and through ICEncryption,
''' and that CGeneric_Encryption_Rijndael round-trips text with parameters the caller supplies. Each
''' test builds its own instances, so no state is shared between tests.
''' </summary>
Public Class CEncryptionTests

    <Fact>
    Public Sub CreateObjectByProgIdMakesCEncryption()
        Assert.IsType(Of CEncryption)(CreateObject("LanvoLio.CEncryption"))
    End Sub

    <Fact>
    Public Sub EncryptWithOwnPassphraseGivesKnownCiphertext()
        ' Pinning an exact ciphertext means the one-argument Encrypt must give the same output for
        ' the same input on every run.
        Assert.Equal("ikp4PrNgr4CwxR/B1mwUFw==", New CEncryption().Encrypt("abc"))
    End Sub

    <Fact>
    Public Sub DecryptGivesBackTextOfSeveralBlocksWithNonAsciiCharacters()
        Dim encryption As New CEncryption()
        ' The text has multi-byte characters and runs past one block, so the round trip covers
        ' text encoding and padding across blocks.
        Dim text As String = "Grüße aus Köln — ünïcödé € 日本語, longer than one AES block"
        Assert.Equal(text, encryption.Decrypt(encryption.Encrypt(text)))
    End Sub

    <Fact>
    Public Sub ComInterfaceEncryptsAndDecrypts()
        Dim com As ICEncryption = New CEncryption()
        Dim cipher As String = com.Encrypt("secret text", "passphrase")
        Assert.NotEqual("secret text", cipher)
        ' The ciphertext must differ from the one-argument Encrypt of the same text.
        Assert.NotEqual(New CEncryption().Encrypt("secret text"), cipher)
        Assert.Equal("secret text", com.Decrypt(cipher, "passphrase"))
        Assert.ThrowsAny(Of Exception)(Function() com.Encrypt("secret text", Nothing))
    End Sub

    <Fact>
    Public Sub StripNullsCutsAtFirstNullOnly()
        Dim encryption As New CEncryption()
        ' Everything from the first Chr(0) on is dropped, and text with no null comes back
        ' unchanged.
        Assert.Equal("abc", encryption.StripNulls("abc" & Chr(0) & "def" & Chr(0)))
        Assert.Equal("abc", encryption.StripNulls("abc"))
    End Sub

    <Fact>
    Public Sub RijndaelUsesCallersParameters()
        Dim rijndael As New CGeneric_Encryption_Rijndael()
        Dim cipher As String = rijndael.Encrypt("some text", "pass", "salt value", "SHA1", 5, "0123456789abcdef", 128)
        Assert.Equal("some text", rijndael.Decrypt(cipher, "pass", "salt value", "SHA1", 5, "0123456789abcdef", 128))
        Assert.ThrowsAny(Of Exception)(Function() rijndael.Decrypt(cipher, "other", "salt value", "SHA1", 5, "0123456789abcdef", 128))
        ' Only the salt differs from the working call, yet Encrypt is expected to throw.
        Assert.ThrowsAny(Of Exception)(Function() rijndael.Encrypt("some text", "pass", "salt", "SHA1", 5, "0123456789abcdef", 128))
    End Sub

    <Fact>
    Public Sub DecryptOfTextThatIsNotACiphertextRaisesAnError()
        ' ThrowsAny also accepts subclasses of FormatException.
        Assert.ThrowsAny(Of FormatException)(Function() New CEncryption().Decrypt("not base64!"))
    End Sub

End Class
