Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module EncryptionHelper
    ''' <summary>
    ''' One string plays two roles: it is the password that PasswordDeriveBytes turns into the DES
    ''' key, and its UTF-8 bytes are the initialization vector.
    ''' </summary>
    Public Const INIT_VECTOR As String = "YOUR_PASSPHRASE_HERE"

    'Decrypt the given string
    Public Function Decrypt(text As String) As String
        Dim cryptoText As Byte() = Convert.FromBase64String(text)
        Dim desAlg As SymmetricAlgorithm = DES.Create()
        Dim bytDecrypted As Byte() = Nothing
        Dim length As Integer = 0
        Using ms = New MemoryStream(cryptoText)
            Dim pdb As PasswordDeriveBytes = New PasswordDeriveBytes(INIT_VECTOR, Nothing)
            Dim decryptor As ICryptoTransform = desAlg.CreateDecryptor(pdb.GetBytes(8), Encoding.UTF8.GetBytes(INIT_VECTOR))
            Using cs = New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                ' The plain text is shorter than its padded cipher text; reads until the stream ends.
                ReDim bytDecrypted(0 To cryptoText.Length - 1)
                Dim read As Integer
                Do
                    read = cs.Read(bytDecrypted, length, cryptoText.Length - length)
                    length += read
                Loop While read > 0
                cs.Close()
            End Using
            ms.Close()
        End Using
        ' Decodes only the `length` bytes actually read, which leaves out the unused tail of the
        ' buffer.
        Return Encoding.UTF8.GetString(bytDecrypted, 0, length)
    End Function
End Module
