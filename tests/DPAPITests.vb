Imports GalveVo

Public Class DPAPITests
    <Fact>
    Public Sub EncryptDecryptRoundTripAndWrongEntropyFails()
        Dim Cipher As String = DPAPI.Encrypt(DPAPI.KeyType.UserKey, "s3cret pass", "salt A")
        Assert.NotEqual("s3cret pass", Cipher)
        Assert.Equal("s3cret pass", DPAPI.Decrypt(Cipher, "salt A", ""))
        ' A wrong entropy must not give the plaintext back; Decrypt may answer Nothing or "", and
        ' either passes.
        Assert.True(String.IsNullOrEmpty(DPAPI.Decrypt(Cipher, "salt B", "")))
    End Sub

    <Fact>
    Public Sub EncryptForRDPGivesUppercaseHexThatDecryptsBack()
        Dim Hex As String = DPAPI.EncryptForRDP(DPAPI.KeyType.UserKey, "Pa55word")
        Assert.Matches("^([0-9A-F]{2})+$", Hex)
        ' Each pair of hex digits parses as one byte, e.g. "4F" gives 79, rebuilding the bytes
        ' that EncryptForRDP encoded.
        Dim Bytes As Byte() = Enumerable.Range(0, Hex.Length \ 2).Select(Function(i) Convert.ToByte(Hex.Substring(i * 2, 2), 16)).ToArray()
        Dim Description As String = ""
        Dim Plain As Byte() = DPAPI.Decrypt(Bytes, Text.Encoding.Unicode.GetBytes(""), Description)
        ' The decrypted bytes must read back as UTF-16, so EncryptForRDP has to encrypt the
        ' password's Unicode bytes.
        Assert.Equal("Pa55word", Text.Encoding.Unicode.GetString(Plain))
    End Sub
End Class
