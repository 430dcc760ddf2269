Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Namespace VScodePrint
Public Class clsEandD
    ''' <summary>
    ''' Turns Base64 cipher text back into UTF-8 text using Rijndael in CBC mode. KeyBytes must be a
    ''' valid key length for the algorithm.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String, _
            ByVal KeyBytes As Byte(), ByVal saltValue As String, ByVal initVector As String) As String
        Dim initVectorBytes As Byte()
        Dim saltValueBytes As Byte()
        Dim cipherTextBytes As Byte()
        Dim Cipher As ICryptoTransform
        Dim memoryStream As MemoryStream
        Dim cryptoStream As CryptoStream
        Dim originalTextBytes As Byte()
        Dim decryptedByteCount As Integer

        ' Convert strings initVector and saltValue to byte arrays_
        ' Convert from Base64 to binary.
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)
        ' Convert.FromBase64String throws FormatException when cipherText is not valid Base64.
        cipherTextBytes = Convert.FromBase64String(cipherText)

        ' Define the Rijndael algorithm object
        ' and create a Cipher object from key and initVector.
        Dim algorithm As RijndaelManaged = New RijndaelManaged()
        algorithm.Mode = CipherMode.CBC
        ' RijndaelManaged uses a 128-bit block by default, so initVector must give 16 ASCII bytes.
        ' CreateDecryptor rejects an IV of another size.
        Cipher = algorithm.CreateDecryptor(KeyBytes, initVectorBytes)

        'Convert to Cipher text bytes into memory stream.
        memoryStream = New MemoryStream(cipherTextBytes)

        'Define memory stream to contain decrypted data.
        cryptoStream = New CryptoStream(memoryStream, Cipher, CryptoStreamMode.Read)
        ' The buffer has one more element than the cipher text. Only decryptedByteCount bytes are
        ' turned into the result, so the unused tail is ignored.
        ReDim originalTextBytes(cipherTextBytes.Length)
        ' Holds the decrypted text
        decryptedByteCount = cryptoStream.Read(originalTextBytes, 0, _
               originalTextBytes.Length)

        'Deal with resources.
        ' -------------------
        memoryStream.Close()
        cryptoStream.Close()

        ' Return the output.
        ' ------------------
        ' creates a new string from the bytes that were decrypted returned
        Decrypt = Encoding.UTF8.GetString(originalTextBytes, _
                0, decryptedByteCount)
    End Function
End Class
End Namespace
