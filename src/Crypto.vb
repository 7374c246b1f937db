Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Hashes, record encryption and the AES helpers used with the central service
''' </summary>
Public Class Crypto

    ''' <summary>master keys for question records; filled by GetMasterKeys, zeroed by the callers after use</summary>
    Public Shared k1 As Byte()
    Public Shared k2 As Byte()

    Private Const KeyLen As Integer = 32
    Private Const IVLen As Integer = 16
    Private Const MacLen As Integer = 32
    Private Const MasterKeyIterations As Integer = 10000
    ' Fixed salt: the master keys depend on the instance name alone, so every web server of one
    ' instance derives the same keys. They are not secret to anyone who knows the instance name.
    Private Shared ReadOnly MasterKeySalt As Byte() = Encoding.UTF8.GetBytes("SSPR record master keys")

    ''' <summary>
    ''' fill k1 (AES-256 key) and k2 (HMAC-SHA256 key) for this instance. The keys are derived
    ''' deterministically from the instance name with PBKDF2 (Rfc2898DeriveBytes) and a fixed salt;
    ''' they are filled again on each call because the callers zero them after use.
    ''' </summary>
    Public Shared Sub GetMasterKeys(ByRef k1 As Byte(), ByRef k2 As Byte(), instanceName As String)
        Using kdf As New Rfc2898DeriveBytes(If(instanceName, String.Empty), MasterKeySalt, MasterKeyIterations)
            Dim km As Byte() = kdf.GetBytes(2 * KeyLen)
            If k1 Is Nothing OrElse k1.Length <> KeyLen Then k1 = New Byte(KeyLen - 1) {}
            If k2 Is Nothing OrElse k2.Length <> KeyLen Then k2 = New Byte(KeyLen - 1) {}
            Array.Copy(km, 0, k1, 0, KeyLen)
            Array.Copy(km, KeyLen, k2, 0, KeyLen)
            Array.Clear(km, 0, km.Length)
        End Using
    End Sub

    ''' <summary>
    ''' AES-256-CBC with a random IV; cipher = IV | ciphertext | HMAC-SHA256(k2, recId | IV | ciphertext),
    ''' so the record is bound to its id
    ''' </summary>
    Public Shared Sub EncryptRecord(recId As Integer, plain As Byte(), k1 As Byte(), k2 As Byte(), ByRef cipher As Byte())
        Using alg As Aes = Aes.Create()
            alg.Mode = CipherMode.CBC
            alg.Padding = PaddingMode.PKCS7
            alg.Key = k1
            alg.GenerateIV()
            Dim ct As Byte()
            Using enc As ICryptoTransform = alg.CreateEncryptor()
                ct = enc.TransformFinalBlock(plain, 0, plain.Length)
            End Using
            Dim rtn(IVLen + ct.Length + MacLen - 1) As Byte
            Array.Copy(alg.IV, 0, rtn, 0, IVLen)
            Array.Copy(ct, 0, rtn, IVLen, ct.Length)
            Dim mac As Byte() = RecordMac(recId, rtn, IVLen + ct.Length, k2)
            Array.Copy(mac, 0, rtn, IVLen + ct.Length, MacLen)
            cipher = rtn
        End Using
    End Sub

    ''' <summary>
    ''' inverse of EncryptRecord; throws CryptographicException when the record was altered or
    ''' belongs to another id
    ''' </summary>
    Public Shared Sub DecryptRecord(recId As Integer, cipher As Byte(), k1 As Byte(), k2 As Byte(), ByRef plain As Byte())
        If cipher Is Nothing OrElse cipher.Length < IVLen + 16 + MacLen Then
            Throw New CryptographicException("Record is too short")
        End If
        Dim ctLen As Integer = cipher.Length - IVLen - MacLen
        Dim mac As Byte() = RecordMac(recId, cipher, IVLen + ctLen, k2)
        Dim diff As Integer = 0
        For i As Integer = 0 To MacLen - 1
            diff = diff Or (mac(i) Xor cipher(IVLen + ctLen + i))
        Next
        If diff <> 0 Then
            Throw New CryptographicException("Record authentication failed for id " & recId.ToString)
        End If
        Using alg As Aes = Aes.Create()
            alg.Mode = CipherMode.CBC
            alg.Padding = PaddingMode.PKCS7
            alg.Key = k1
            Dim iv(IVLen - 1) As Byte
            Array.Copy(cipher, 0, iv, 0, IVLen)
            alg.IV = iv
            Using dec As ICryptoTransform = alg.CreateDecryptor()
                plain = dec.TransformFinalBlock(cipher, IVLen, ctLen)
            End Using
        End Using
    End Sub

    ''' <summary>HMAC-SHA256 with key k2 over the record id (4 bytes, little endian) and buf(0..len)</summary>
    Private Shared Function RecordMac(recId As Integer, buf As Byte(), len As Integer, k2 As Byte()) As Byte()
        Using hm As New HMACSHA256(k2)
            Dim idb As Byte() = BitConverter.GetBytes(recId)
            hm.TransformBlock(idb, 0, idb.Length, Nothing, 0)
            hm.TransformFinalBlock(buf, 0, len)
            Return hm.Hash
        End Using
    End Function

    ''' <summary>MD5 (16 bytes) of the UTF-8 bytes of s</summary>
    Public Shared Function CalculateMd5FromString(s As String) As Byte()
        Using md As MD5 = MD5.Create()
            Return md.ComputeHash(Encoding.UTF8.GetBytes(s))
        End Using
    End Function

    Public Class FileMd5
        ''' <summary>MD5 of the file's content as upper-case hex</summary>
        Public Md5Str As String
    End Class

    Public Shared Function Md5File(path As String) As FileMd5
        Using md As MD5 = MD5.Create(), fs As FileStream = File.OpenRead(path)
            Return New FileMd5 With {.Md5Str = ToHex(md.ComputeHash(fs))}
        End Using
    End Function

    ''' <summary>licence checksum: MD5 of the UTF-8 bytes of s as upper-case hex</summary>
    Public Shared Function ComputeJalremexMD5(s As String) As String
        Return ToHex(CalculateMd5FromString(s))
    End Function

    Private Shared Function ToHex(b As Byte()) As String
        Return BitConverter.ToString(b).Replace("-", String.Empty)
    End Function

    ''' <summary>
    ''' session key for the central service: key (32 bytes, filled in place) = SHA-256 of src(offset..offset+count)
    ''' </summary>
    Public Shared Sub GetWebsiteKey(key As Byte(), src As Byte(), offset As Integer, count As Integer)
        Using sha As SHA256 = SHA256.Create()
            Dim h As Byte() = sha.ComputeHash(src, offset, count)
            Array.Copy(h, 0, key, 0, KeyLen)
        End Using
    End Sub

    ''' <summary>
    ''' encrypt (decrypt False) or decrypt (True) buf(offset..offset+count) with the caller's Key and IV
    ''' and the provider's mode and padding (CBC, PKCS7); result has the padding removed on decrypt
    ''' </summary>
    Public Shared Sub doencryption(alg As AesCryptoServiceProvider, decrypt As Boolean, buf As Byte(), offset As Integer, count As Integer, ByRef result As Byte())
        Using xf As ICryptoTransform = If(decrypt, alg.CreateDecryptor(), alg.CreateEncryptor())
            result = xf.TransformFinalBlock(buf, offset, count)
        End Using
    End Sub

End Class
