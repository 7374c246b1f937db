' Question records are encrypted bound to their record id.
Public Class CryptoTests

    ''' <summary>
    ''' UTF-16 bytes, so the plaintext holds zero bytes between its ASCII characters.
    ''' </summary>
    Private Shared ReadOnly Plain As Byte() = Text.Encoding.Unicode.GetBytes("Name of the first pet?")

    ''' <summary>
    ''' Both master keys come back ByRef, so a caller can decrypt with the same pair that encrypted
    ''' under recId.
    ''' </summary>
    Private Shared Function Encrypted(recId As Integer, ByRef k1 As Byte(), ByRef k2 As Byte()) As Byte()
        Dim cipher As Byte() = Nothing
        Crypto.GetMasterKeys(k1, k2, "TestInstance")
        Crypto.EncryptRecord(recId, Plain, k1, k2, cipher)
        Return cipher
    End Function

    <Fact>
    Public Sub Record_RoundTripsUnderItsOwnId()
        Dim k1 As Byte() = Nothing, k2 As Byte() = Nothing, back As Byte() = Nothing
        Dim cipher As Byte() = Encrypted(42, k1, k2)
        Crypto.DecryptRecord(42, cipher, k1, k2, back)
        Assert.Equal(Plain, back)
    End Sub

    <Fact>
    Public Sub Record_RefusesAnotherIdOrAChangedByte()
        Dim k1 As Byte() = Nothing, k2 As Byte() = Nothing, back As Byte() = Nothing
        Dim cipher As Byte() = Encrypted(42, k1, k2)
        ' The same cipher under id 43 instead of 42 must fail, since the id is bound into the
        ' record.
        Assert.ThrowsAny(Of Exception)(Sub() Crypto.DecryptRecord(43, cipher, k1, k2, back))
        ' Flipping the lowest bit of the middle byte must make decryption under the right id fail
        ' as well.
        cipher(cipher.Length \ 2) = cipher(cipher.Length \ 2) Xor CByte(1)
        Assert.ThrowsAny(Of Exception)(Sub() Crypto.DecryptRecord(42, cipher, k1, k2, back))
    End Sub

End Class
