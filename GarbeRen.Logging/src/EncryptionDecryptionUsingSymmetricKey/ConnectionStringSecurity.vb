Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Namespace EncryptionDecryptionUsingSymmetricKey

''' <summary>
''' EncryptString and DecryptString are a matched pair. The text is Base64 of a 16-byte IV followed
''' by AES ciphertext, using the Aes.Create() defaults of CBC mode with PKCS7 padding.
''' </summary>
Public Class ConnectionStringSecurity
    ''' <summary>
    ''' Encrypts a string using AES encryption with the specified key.
    ''' </summary>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="plainText">The plain text string to be encrypted.</param>
    ''' <returns>The base64-encoded encrypted string.</returns>
    Public Shared Function EncryptString(key As String, plainText As String) As String
        Dim iv() As Byte
        Dim encryptedBytes() As Byte
        Using aesAlg As Aes = Aes.Create()
            ' The key's UTF-8 bytes must be 16, 24 or 32 long, or setting Key throws. For example,
            ' a 32-character ASCII key gives AES-256.
            aesAlg.Key = Encoding.UTF8.GetBytes(key)
            ' A new random IV is made on each call, so encrypting the same text twice gives
            ' different output.
            aesAlg.GenerateIV()
            iv = aesAlg.IV
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            Using msEncrypt As New MemoryStream()
                msEncrypt.Write(iv, 0, iv.Length)
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)
                        swEncrypt.Write(plainText)
                    End Using
                    ' Taken after the writer is disposed, which closes the crypto stream and
                    ' flushes the final padded block. MemoryStream.ToArray still works after the
                    ' stream is closed.
                    encryptedBytes = msEncrypt.ToArray()
                End Using
            End Using
        End Using
        Return Convert.ToBase64String(encryptedBytes)
    End Function

    ''' <summary>
    ''' Decrypts a string encrypted with AES encryption using the specified key.
    ''' </summary>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="cipherText">The base64-encoded encrypted string to be decrypted.</param>
    ''' <returns>The decrypted plain text string.</returns>
    Public Shared Function DecryptString(key As String, cipherText As String) As String
        Dim encryptedBytes() As Byte = Convert.FromBase64String(cipherText)

        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Encoding.UTF8.GetBytes(key)

            Using msDecrypt As New MemoryStream(encryptedBytes)
                Dim iv(15) As Byte
                ' Reads back the IV that EncryptString wrote first. The rest of the bytes are the
                ' ciphertext.
                msDecrypt.Read(iv, 0, iv.Length)
                aesAlg.IV = iv

                Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt)
                        Return srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function

End Class

End Namespace
