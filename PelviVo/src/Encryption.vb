' Encrypts and decrypts strings with Rijndael in CBC mode. The key comes from a pass phrase and
' salt through PasswordDeriveBytes, and the IV is the ASCII bytes of a supplied string. Decrypt
' reverses Encrypt only when every parameter matches; ciphertext is carried as Base64. Both return
' an empty string on any failure instead of throwing.
Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Module Encryption
    Public Function Encrypt(passtext As String, passPhrase As String, saltV As String, hashstring As String, Iterations As Integer, initVect As String, keysize As Integer) As String
        Try
            Dim initialVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVect)
            Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltV)
            Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(passtext)

            Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashstring, Iterations)
            ' keysize is in bits, so 256 yields 32 key bytes. The IV must be 16 bytes for the
            ' default 128-bit block, so a 16-character ASCII string, or creating the transform
            ' fails.
            Dim keyBytes As Byte() = password.GetBytes(keysize / 8)
            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC
            Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initialVectorBytes)

            Dim memoryStream As New MemoryStream()
            Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            ' FlushFinalBlock writes the padded last block; reading the stream before it would
            ' drop the tail of the ciphertext.
            cryptoStream.FlushFinalBlock()
            Dim cipherTextBytes As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cryptoStream.Close()
            Return Convert.ToBase64String(cipherTextBytes)
        Catch ex As Exception
            ' Shows the error to the user and returns an empty string, which callers receive
            ' instead of an exception.
            sMsgDlg("Error occured while encryption" + ex.Message, 2)
            sMsgDlg("Error-Encrypt:" + ex.StackTrace, 2)
            Return ""
        End Try

    End Function

    Public Function Decrypt(cipherText As String, passPhrase As String, saltValue As String, hashAlgorithm As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
        Try
            Dim initialVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
            ' Text that is not valid Base64 throws here and ends in the empty-string return.
            Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)
            Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
            Dim keyBytes As Byte() = password.GetBytes(keySize / 8)
            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC
            Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initialVectorBytes)
            Dim memoryStream As New MemoryStream(cipherTextBytes)
            Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
            ' A VB array bound is the last index, so this holds ciphertext length plus one bytes.
            ' Decrypted output never exceeds the ciphertext length because padding is removed.
            Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}
            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
            Dim readCount As Integer = decryptedByteCount
            ' CryptoStream.Read may return fewer bytes than asked, so reading repeats until it
            ' returns zero.
            While readCount > 0
                readCount = cryptoStream.Read(plainTextBytes, decryptedByteCount, plainTextBytes.Length - decryptedByteCount)
                decryptedByteCount += readCount
            End While
            memoryStream.Close()
            cryptoStream.Close()
            ' Only the bytes actually read are decoded, so unused buffer space never reaches the
            ' string.
            Return Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Catch ex As Exception
            InitialLog("Pelvivo.encrypt : Error occured while decryption-----" + ex.Message, 2)
            InitialLog("Pelvivo.encrypt : Error-Decrypt:" + ex.StackTrace, 2)
            InitialLog("Pelvivo.encrypt : " + ex.Source, 0)
            Return ""
        End Try

    End Function

End Module
