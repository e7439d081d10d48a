Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports GaldeLio.Common5


Public Class CryptoAES

    Public Shared Function Encrypt(plainText As String, ByVal password As String, ByVal salt As String, ByVal IV As String) As String
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        'Check arguments.
        If String.IsNullOrEmpty(plainText) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "plaintext is empty")
            Return ""
        End If

        Try
            ' Convert strings into byte arrays.
            ' Let us assume that plaintext contains UTF8-encoded characters.
            Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(IV)
            Dim saltBytes = Encoding.ASCII.GetBytes(salt)
            Dim plainTextBytes = Encoding.UTF8.GetBytes(plainText)

            ' First, we must create a password, from which the key will be derived.
            ' This password will be generated from the specified passphrase and 
            ' salt value. The password will be created using the specified hash 
            ' algorithm. Password creation can be done in several iterations.
            Using derivedBytes = New Security.Cryptography.Rfc2898DeriveBytes(password,
                                                                            saltBytes, 2)
                ' Use the password to generate pseudo-random bytes for the encryption
                ' key. Specify the size of the key in bytes (instead of bits).
                Dim keyBytes = derivedBytes.GetBytes(32)

                ' Create uninitialized Rijndael encryption object.
                Using symmetricKey = New System.Security.Cryptography.RijndaelManaged
                    ' It is reasonable to set encryption mode to Cipher Block Chaining
                    ' (CBC). Use default options for other symmetric key parameters.
                    symmetricKey.Mode = Security.Cryptography.CipherMode.CBC

                    ' Generate encryptor from the existing key bytes and initialization 
                    ' vector. Key size will be defined based on the number of the key 
                    ' bytes.
                    Using encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

                        ' Define memory stream which will be used to hold encrypted data.
                        Using memoryStream = New System.IO.MemoryStream
                            Using cryptoStream = New System.Security.Cryptography.CryptoStream(memoryStream,
                                                                                               encryptor,
                                                                                               Security.Cryptography.CryptoStreamMode.Write)
                                ' Write encrypted data to the memory stream.
                                cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
                                cryptoStream.FlushFinalBlock()
                                ' Convert our ciphertext into a text string.
                                Return Convert.ToBase64String(memoryStream.ToArray())
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Encrypt failed: " & ex.Message)
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    Public Shared Function Decrypt(cipherText As String, ByVal password As String, ByVal salt As String, ByVal IV As String) As String
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        'Check arguments.
        If String.IsNullOrEmpty(cipherText) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "ciphertext is empty")
            Return ""
        End If

        Try
            ' Convert strings defining encryption key characteristics into byte
            ' arrays. Let us assume that strings only contain ASCII codes.
            ' If strings include Unicode characters, use Unicode, UTF7, or UTF8
            ' encoding.
            Dim initVectorBytes = Encoding.ASCII.GetBytes(IV)
            Dim saltBytes = Encoding.ASCII.GetBytes(salt)
            ' Convert our ciphertext into a byte array.
            Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

            ' First, we must create a password, from which the key will be 
            ' derived. This password will be generated from the specified 
            ' passphrase and salt value. The password will be created using
            ' the specified hash algorithm. Password creation can be done in
            ' several iterations.
            Using derivedBytes = New Security.Cryptography.Rfc2898DeriveBytes(password,
                                                                            saltBytes, 2)
                ' Use the password to generate pseudo-random bytes for the encryption
                ' key. Specify the size of the key in bytes (instead of bits).
                Dim keyBytes = derivedBytes.GetBytes(32)

                ' Create uninitialized Rijndael encryption object.
                Using symmetricKey = New System.Security.Cryptography.RijndaelManaged()
                    ' It is reasonable to set encryption mode to Cipher Block Chaining
                    ' (CBC). Use default options for other symmetric key parameters.
                    symmetricKey.Mode = System.Security.Cryptography.CipherMode.CBC

                    ' Generate decryptor from the existing key bytes and initialization 
                    ' vector. Key size will be defined based on the number of the key 
                    ' bytes.
                    Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
                    Dim byteCount As Integer = 0

                    Using decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

                        ' Define memory stream which will be used to hold encrypted data.
                        Using memoryStream = New System.IO.MemoryStream(cipherTextBytes)
                            Using cryptoStream = New System.Security.Cryptography.CryptoStream(memoryStream,
                                                                                               decryptor,
                                                                                               System.Security.Cryptography.CryptoStreamMode.Read)

                                ' Since at this point we don't know what the size of decrypted data
                                ' will be, allocate the buffer long enough to hold ciphertext;
                                ' plaintext is never longer than ciphertext.
                                ' Start decrypting; a read may return fewer bytes than asked, so
                                ' read until the stream ends.
                                Dim bytesRead As Integer
                                Do
                                    bytesRead = cryptoStream.Read(plainTextBytes, byteCount,
                                                                  plainTextBytes.Length - byteCount)
                                    byteCount += bytesRead
                                Loop While bytesRead > 0
                                ' Convert decrypted data into a text string.
                                Return Encoding.UTF8.GetString(plainTextBytes, 0, byteCount)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Decrypt failed: " & ex.Message)
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function
End Class
