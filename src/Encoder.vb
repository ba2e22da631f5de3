' Encrypts and decrypts strings with Rijndael, using a 32-byte key and 16-byte IV that PBKDF2
' (Rfc2898DeriveBytes) derives from the public password field. The text is handled as UTF-16
' bytes, and the ciphertext is carried as Base64. Encrypt and Decrypt each build a fresh
' derivation through DeriveBytesKeyGenerator, so the password must be the same when a string is
' encrypted and when it is decrypted.
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography


Public Class Encoder
    ''' <summary>
    ''' Feeds both the PBKDF2 password and its salt, so changing it makes earlier ciphertext
    ''' undecryptable.
    ''' </summary>
    Public sEncryptPassword As String = "CHANGE_ME_ENCRYPTION_PASSWORD"

    Function [Encrypt](ByVal InputText As String) As String
        Dim Algorithm As New RijndaelManaged()
        Dim PlainText As Byte() = System.Text.Encoding.Unicode.GetBytes(InputText)
        Dim RijndaelKey As DeriveBytes = DeriveBytesKeyGenerator()
        ' Successive GetBytes calls return successive output bytes, so the key and IV differ;
        ' Decrypt must request them in the same order.
        Dim Encryptor As ICryptoTransform = Algorithm.CreateEncryptor(RijndaelKey.GetBytes(32), RijndaelKey.GetBytes(16))
        Dim MemStream As New MemoryStream()
        Dim CryptStream As New CryptoStream(MemStream, Encryptor, CryptoStreamMode.Write)
        
        CryptStream.Write(PlainText, 0, PlainText.Length)
        ' Writes the final padded block; without it the last partial block would be missing from
        ' MemStream.
        CryptStream.FlushFinalBlock()
        
        Dim CipherBytes As Byte() = MemStream.ToArray
        MemStream.Close()
        CryptStream.Close()

        Dim CipherText As String = Convert.ToBase64String(CipherBytes)
        Return CipherText
    End Function

    Function [Decrypt](ByVal InputText As String) As String        
        Dim Algorithm As New RijndaelManaged()        
        Dim EncryptedBytes As Byte() = Convert.FromBase64String(InputText)
        Dim RijndaelKey As DeriveBytes = DeriveBytesKeyGenerator()        
        Dim Decryptor As ICryptoTransform = Algorithm.CreateDecryptor(RijndaelKey.GetBytes(32), RijndaelKey.GetBytes(16))        
        Dim MemStream As New MemoryStream(EncryptedBytes)        
        Dim CryptStream As New CryptoStream(MemStream, Decryptor, CryptoStreamMode.Read)                
        ' The ciphertext length is an upper bound, because the decrypted text loses its padding.
        Dim PlainBytes As Byte() = New Byte(EncryptedBytes.Length - 1) {}        
        Dim Count As Integer = CryptStream.Read(PlainBytes, 0, PlainBytes.Length)                
        MemStream.Close()        
        CryptStream.Close()
        ' Only Count bytes are decoded, so the unused tail of the buffer is dropped.
        Dim PlainText As String = Encoding.Unicode.GetString(PlainBytes, 0, Count)        
        Return PlainText    
    End Function    

    Private Function DeriveBytesKeyGenerator() As DeriveBytes

    	Dim PasswordBytes As Byte() = Encoding.ASCII.GetBytes(sEncryptPassword)
    	Dim RequiredPasswordBytes As Integer = 8
    	' Rfc2898DeriveBytes rejects salts shorter than 8 bytes. For example, a 3-byte password
    	' gives 5 here and is zero-padded to 8 bytes.
    	Dim ExtraPasswordBytes As Integer = RequiredPasswordBytes - PasswordBytes.Length
    	
    	If ExtraPasswordBytes > 0 Then    	
    	    Dim PasswordBytesEx As Byte() = New Byte(RequiredPasswordBytes - 1) {}
    	    Buffer.BlockCopy(PasswordBytes, 0, PasswordBytesEx, 0, PasswordBytes.Length)
    	    PasswordBytes = PasswordBytesEx
    	End If    
    	Dim DeriveBytesKey As DeriveBytes = New Rfc2898DeriveBytes(sEncryptPassword, PasswordBytes)        
    	Return DeriveBytesKey    
    End Function    

End Class
