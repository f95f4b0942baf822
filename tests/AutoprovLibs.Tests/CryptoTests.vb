''' <summary>
''' Checks that Cloud.AESCrypto string and byte encryption round-trip under the same key and do not
''' return the original under another key. Decrypted bytes are compared only over the first 17
''' bytes, so any trailing bytes after decryption are accepted.
''' </summary>
Public Class CryptoTests

    <Fact>
    Public Sub StringsAndBytesRoundTripUnderTheirKeyOnly()
        Dim secret = Cloud.AESCrypto.Encryption.String2String("SchemeGUID=abc;MachineID=m1", "key-one")
        Assert.Equal("SchemeGUID=abc;MachineID=m1", Cloud.AESCrypto.Decryption.String2String(secret, "key-one"))
        Assert.NotEqual("SchemeGUID=abc;MachineID=m1", Cloud.AESCrypto.Decryption.String2String(secret, "key-two"))

        Dim bytes As Byte() = {1, 2, 3, 250, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}
        Dim encrypted = Cloud.AESCrypto.Encryption.Bytes2Bytes(bytes, "key-one")
        Dim decrypted = Cloud.AESCrypto.Decryption.Bytes2Bytes(encrypted, "key-one")
        Assert.Equal(bytes, decrypted.Take(bytes.Length))
        Assert.NotEqual(bytes, Cloud.AESCrypto.Decryption.Bytes2Bytes(encrypted, "key-two").Take(bytes.Length))
    End Sub

End Class
