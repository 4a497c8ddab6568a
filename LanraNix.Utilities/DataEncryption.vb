Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts tax IDs for storage in the data file (AES, Base64). The same text always gives the same
''' ciphertext, so stored values are compared with =. A TIN of up to 15 characters gives 24 characters.
''' </summary>
Public Class DataEncryption

    Private Shared ReadOnly Key As Byte() = Encoding.ASCII.GetBytes("LnxTaxData#Key16")
    Private Shared ReadOnly IV As Byte() = Encoding.ASCII.GetBytes("LnxTaxData#IV_16")

    ''' <summary>
    ''' The ciphertext of the text. Nothing or "" gives "".
    ''' </summary>
    Public Shared Function Encrypt(plainText As String) As String
        If String.IsNullOrEmpty(plainText) Then Return String.Empty
        Dim data As Byte() = Encoding.UTF8.GetBytes(plainText)
        Using aes As Aes = Aes.Create(), encryptor As ICryptoTransform = aes.CreateEncryptor(Key, IV)
            Return Convert.ToBase64String(encryptor.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    ''' <summary>
    ''' The text of the ciphertext. Nothing gives "". A value that is not a ciphertext (plain text, or text
    ''' already decrypted) is returned as given.
    ''' </summary>
    Public Shared Function Decrypt(cipherText As String) As String
        If String.IsNullOrEmpty(cipherText) Then Return String.Empty
        Try
            Dim data As Byte() = Convert.FromBase64String(cipherText)
            If data.Length = 0 OrElse data.Length Mod 16 <> 0 Then Return cipherText
            Using aes As Aes = Aes.Create(), decryptor As ICryptoTransform = aes.CreateDecryptor(Key, IV)
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
            End Using
        Catch ex As FormatException
            Return cipherText
        Catch ex As CryptographicException
            Return cipherText
        End Try
    End Function

End Class
