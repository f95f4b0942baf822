Imports System.Text
Imports System.Web
Imports System.Security.Cryptography

Partial Public Class Cloud

    Partial Public Class AESCrypto

        Public Shared Sub DoTask()
        End Sub

        '01.05.2018

        Private Shared Function RedimAesKey(key As String) As String
            ' Pads with NUL characters up to the next multiple of 16 and then keeps only the first
            ' 16 characters, so any non-empty key comes back exactly 16 long. For example, "abc"
            ' becomes "abc" plus 13 NULs, and a 20-character key is padded to 32 and cut back to
            ' its first 16. A key of exactly 16 is returned as is, and an empty string stays empty
            ' because 0 Mod 16 is 0.
            If (key.Length Mod 16 <> 0) Then
                key = key.PadRight(16 * (key.Length \ 16 + 1), vbNullChar)
            End If
            Return key.Substring(0, Math.Min(key.Length, 16))
        End Function

        ''' <summary>
        ''' Produces exactly keyLength bytes. A longer key is cut, its ASCII bytes are taken
        ''' (non-ASCII characters become '?'), and Array.Resize fills any shortfall with zero bytes,
        ''' so "abc" with keyLength 16 gives three key bytes followed by 13 zeros. A null or empty
        ''' key skips the block and returns the newly allocated array.
        ''' </summary>
        Private Shared Function AesKeyBytes(key As String, keyLength As Integer) As Byte()
            Dim keybytes As Byte() = New Byte(keyLength - 1) {}
            If (Not String.IsNullOrEmpty(key)) Then
                If (key.Length > keyLength) Then
                    key = key.Substring(0, keyLength)
                End If
                keybytes = System.Text.Encoding.ASCII.GetBytes(key)
                Array.Resize(keybytes, keyLength)
            End If
            Return keybytes
        End Function

        ''' <summary>
        ''' Swallows the exception for null or malformed Base64 and returns Nothing, so the
        ''' decryption entry points pass Nothing on instead of throwing.
        ''' </summary>
        Private Shared Function FromBase64(inString As String) As Byte()
            Try
                Return Convert.FromBase64String(inString)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Null or empty input gives an empty string rather than an exception, so an encryption
        ''' that produced no bytes serializes as "".
        ''' </summary>
        Private Shared Function ToBase64(inBytes As Byte()) As String
            If inBytes IsNot Nothing AndAlso inBytes.Length > 0 Then
                Return Convert.ToBase64String(inBytes, Base64FormattingOptions.None)
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Writes each byte as "0x", two lowercase hex digits and a trailing space, e.g. {10, 255}
        ''' gives "0x0a 0xff ".
        ''' </summary>
        Private Shared Function ToHexString(inBytes As Byte()) As String
            If inBytes IsNot Nothing AndAlso inBytes.Length > 0 Then
                Dim sb As New StringBuilder
                For Each b As Byte In inBytes
                    sb.AppendFormat("0x{0:x2} ", b)
                Next
                Return sb.ToString()
            End If
            Return ""
        End Function

        Public Class Encryption

            Public Shared Function Bytes2Bytes(inBytes As Byte(), key As String) As Byte()
                Return AESEncrypt(inBytes, key)
            End Function

            Public Shared Function Bytes2String(inBytes As Byte(), key As String) As String
                Return ToBase64(AESEncrypt(inBytes, key))
            End Function

            ''' <summary>
            ''' A null string is encrypted as empty input. The text is encoded as UTF-8, which is
            ''' the encoding Decryption.Bytes2String uses to turn it back into text.
            ''' </summary>
            Public Shared Function String2Bytes(inString As String, key As String) As Byte()
                If inString Is Nothing Then
                    inString = String.Empty
                End If
                Return AESEncrypt(System.Text.Encoding.UTF8.GetBytes(inString), key)
            End Function

            Public Shared Function String2String(inString As String, key As String) As String
                Return ToBase64(String2Bytes(inString, key))
            End Function

            ''' <summary>
            ''' Configured exactly like AESDecrypt: zero padding, CBC, a 16-byte key from
            ''' AesKeyBytes, and the IV set to those same key bytes. Ciphertext therefore only
            ''' round-trips between the two when both get the same key string. Zero padding rounds
            ''' the output up to whole 16-byte blocks, so 20 input bytes give 32.
            ''' </summary>
            Private Shared Function AESEncrypt(inBytes As Byte(), key As String) As Byte()
                Using aes = New AesCryptoServiceProvider()
                    aes.Padding = PaddingMode.Zeros
                    aes.Mode = CipherMode.CBC
                    aes.Key = AesKeyBytes(key, 16)
                    aes.IV = aes.Key
                    Using transform = aes.CreateEncryptor()
                        Return transform.TransformFinalBlock(inBytes, 0, inBytes.Length)
                    End Using
                End Using
            End Function
        End Class

        Public Class Decryption

            Public Shared Function Bytes2Bytes(inBytes As Byte(), key As String) As Byte()
                Return AESDecrypt(inBytes, key)
            End Function

            Public Shared Function String2Bytes(inString As String, key As String) As Byte()
                ' FromBase64 may return Nothing; AESDecrypt then fails inside its Try and returns
                ' Nothing as well, so a bad Base64 string ends as Nothing rather than an
                ' exception.
                Return AESDecrypt(FromBase64(inString), key)
            End Function

            ''' <summary>
            ''' Zero padding cannot be told apart from data, so trailing zero bytes are trimmed
            ''' before decoding. For example, "abc" encrypted into one 16-byte block decrypts to 3
            ''' bytes plus 13 zeros, and the loop removes the 13. Any genuine trailing NUL bytes of
            ''' the plaintext are removed too.
            ''' </summary>
            Public Shared Function Bytes2String(inBytes As Byte(), key As String) As String
                Dim decryptedBytes As Byte() = AESDecrypt(inBytes, key)
                ' A failed decryption is passed on as Nothing without further processing.
                If decryptedBytes Is Nothing Then Return Nothing
                While decryptedBytes.Length > 0 AndAlso decryptedBytes(decryptedBytes.Length - 1) = 0
                    Array.Resize(decryptedBytes, decryptedBytes.Length - 1)
                End While
                Return HelpersTerziusPublic.InOut.ByteArrayToString(decryptedBytes, Encoding.UTF8)
            End Function

            Public Shared Function String2String(inString As String, key As String) As String
                ' Same path as String2Bytes, so malformed Base64 makes this return Nothing.
                Return Bytes2String(FromBase64(inString), key)
            End Function

            Private Shared Function AESDecrypt(inBytes As Byte(), key As String) As Byte()
                Using aes = New AesCryptoServiceProvider()
                    aes.Padding = PaddingMode.Zeros
                    aes.Mode = CipherMode.CBC
                    aes.Key = AesKeyBytes(key, 16)
                    aes.IV = aes.Key
                    Using transform = aes.CreateDecryptor()
                        Dim outBytes As Byte() = Nothing

                        ' Any failure returns Nothing, such as null input or a length that is not
                        ' a whole number of 16-byte blocks. Zero padding has no padding check, so
                        ' a wrong key is not detected here and simply yields unreadable bytes.
                        Try
                            outBytes = transform.TransformFinalBlock(inBytes, 0, inBytes.Length)
                        Catch ex As System.Exception
                            'data that cannot be decrypted gives Nothing
                        End Try

                        Return outBytes
                    End Using
                End Using

            End Function

        End Class

    End Class

End Class
