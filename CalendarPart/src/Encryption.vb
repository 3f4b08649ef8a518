Imports System
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Module Encryption
    ''' <summary>
    ''' Derives a key from passPhrase and the salt with PasswordDeriveBytes, using the named hash
    ''' and iteration count. It encrypts the UTF-8 text with Rijndael in CBC mode and returns
    ''' Base64. On any error it logs and returns an empty string, whereas Decrypt rethrows.
    ''' </summary>
    Public Function Encrypt(ByVal passtext As String, ByVal passPhrase As String, ByVal saltV As String, ByVal hashstring As String, ByVal Iterations As Integer, ByVal initVect As String, ByVal keysize As Integer) As String

        Try

            Dim initvectbytes As Byte() = Encoding.ASCII.GetBytes(initVect)

            Dim saltvbytes As Byte() = Encoding.ASCII.GetBytes(saltV)

            Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(passtext)

            Dim password = New PasswordDeriveBytes(passPhrase, saltvbytes, hashstring, Iterations)
            ' keysize is in bits: 256 gives CInt(256 / 8) = 32 key bytes. The result must be a key
            ' size that Rijndael accepts.
            Dim keyBytes As Byte() = password.GetBytes(CInt(keysize / 8))

            Dim symmetricKey As RijndaelManaged = New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC
            ' The IV is the ASCII bytes of initVect and must match the 16-byte default block size,
            ' or CreateEncryptor throws.
            Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initvectbytes)

            Dim memoryStream = New MemoryStream()
            Dim cryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            ' FlushFinalBlock writes the padded last block; without it the ciphertext would lack
            ' that block and Decrypt would fail.
            cryptoStream.FlushFinalBlock()
            Dim cipherTextBytes As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cryptoStream.Close()
            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
            Return cipherText
        Catch e As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEncrypt : Error occured while encryption" & e.Message, LogType.ZOHOCALENDAR)
            ModUtil.LogTheMessage("EvdezaCalendar.calEncrypt : Error-Encrypt:" + e.StackTrace, LogType.ZOHOCALENDAR)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reverses Encrypt, so every parameter must equal the one used to encrypt or the derived key
    ''' or IV differs and decryption fails. Errors, including invalid Base64, are logged and thrown
    ''' to the caller.
    ''' </summary>
    Public Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String

        Try

            Dim initvectbytes As Byte() = Encoding.ASCII.GetBytes(initVector)

            Dim saltvbytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

            Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

            Dim password = New PasswordDeriveBytes(passPhrase, saltvbytes, hashAlgorithm, passwordIterations)


            ' Convert key to a byte array.

            Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))

            ' Get the symmetric key object.

            Dim symmetricKey As RijndaelManaged = New RijndaelManaged()

            symmetricKey.Mode = CipherMode.CBC

            ' Create decryptor object.

            Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initvectbytes)


            Dim memoryStream = New MemoryStream(cipherTextBytes)


            Dim cryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

            ' New Byte(n) has n + 1 elements. Plaintext after padding removal is never longer than
            ' the ciphertext, so this buffer holds all of it.
            Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}

            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
            Dim readCount As Integer = decryptedByteCount
            ' A single Read may return fewer bytes than requested, so reading continues until it
            ' returns 0.
            While readCount > 0
                readCount = cryptoStream.Read(plainTextBytes, decryptedByteCount, plainTextBytes.Length - decryptedByteCount)
                decryptedByteCount += readCount
            End While

            memoryStream.Close()

            cryptoStream.Close()


            ' Only the decryptedByteCount bytes actually read are decoded, so the unused tail of
            ' the buffer adds no characters.
            Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)


            Return plainText
        Catch e As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEncrypt : Exception occured while decryption-----" & e.Message, LogType.ZOHOCALENDAR)
            ModUtil.LogTheMessage("EvdezaCalendar.calEncrypt : Error-Decrypt:" + e.StackTrace, LogType.ZOHOCALENDAR)
            Throw e
        End Try

    End Function

End Module
