''' <summary>
''' Reversible encryption of the passwords and other values kept in the configuration file and
''' the database: AES with a key derived from a phrase in the code and a random IV per value.
''' PassWord_Crypt encrypts, PassWord_EnCrypt decrypts; an empty value stays empty.
''' </summary>
Public Class CryptEncrypt

    Private Const KeyPhrase As String = "Update4to5 CryptEncrypt key"

    Private Shared Function CreateAes() As System.Security.Cryptography.Aes
        Dim aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(KeyPhrase))
        End Using
        Return aes
    End Function

    ''' <summary>
    ''' Returns the Base64 text of the IV followed by the cipher.
    ''' </summary>
    Public Function PassWord_Crypt(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Using aes As System.Security.Cryptography.Aes = CreateAes()
            aes.GenerateIV()
            Dim plain() As Byte = System.Text.Encoding.UTF8.GetBytes(value)
            Using enc As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
                Dim cipher() As Byte = enc.TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Throws for text PassWord_Crypt did not write; the callers catch it or let it end the read.
    ''' </summary>
    Public Function PassWord_EnCrypt(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim data() As Byte = Convert.FromBase64String(value)
        Using aes As System.Security.Cryptography.Aes = CreateAes()
            Dim ivLength As Integer = aes.BlockSize \ 8
            If data.Length <= ivLength Then Throw New System.Security.Cryptography.CryptographicException("Value is not encrypted.")
            aes.IV = data.Take(ivLength).ToArray()
            Using dec As System.Security.Cryptography.ICryptoTransform = aes.CreateDecryptor()
                Return System.Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(data, ivLength, data.Length - ivLength))
            End Using
        End Using
    End Function

End Class
