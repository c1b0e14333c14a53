Imports System.IO
Imports System.Security.Cryptography

Public NotInheritable Class Simple3Des
  Public Const DefaultPassword As String = "__PLACEHOLDER_PASSWORD__"
  Private TripleDes As New TripleDESCryptoServiceProvider

  Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
    Dim sha1 As New SHA1CryptoServiceProvider
    ' Hash the key  
    Dim keyBytes() As Byte = Text.Encoding.Unicode.GetBytes(key)
    Dim hash() As Byte = sha1.ComputeHash(keyBytes)
    ' Truncate or pad the hash  
    ReDim Preserve hash(length - 1)
    Return hash
  End Function

  Sub New(ByVal key As String)
    ' Initialize the crypto provider.  
    TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
    TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

  End Sub


  Public Function EncryptData(ByVal plaintext As String) As String
    ' Convert the plaintext string to a byte array.   
    Dim plaintextBytes() As Byte =
                    Text.Encoding.Unicode.GetBytes(plaintext)
    Dim m_stream As New System.IO.MemoryStream
    '   Create the stream.  
    Dim ts As New System.Security.Cryptography.CryptoStream(m_stream,
    TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
    '    Write the bytes to the stream.  
    ts.Write(plaintextBytes, 0, plaintextBytes.Length)
    ts.FlushFinalBlock()
    '   Convert the encrypted stream to a printable string. 
    Return Convert.ToBase64String(m_stream.ToArray)
  End Function


  Public Function DecryptData(ByVal encryptedtext As String) As String
    ' Convert the encrypted text string to a byte array.  
    If String.IsNullOrEmpty(encryptedtext) Then Return ""
    Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

    Dim m_stream As New System.IO.MemoryStream
    '   Create the stream.  
    Dim ts As New System.Security.Cryptography.CryptoStream(m_stream,
    TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
    '    Write the bytes to the stream.  
    ts.Write(encryptedBytes, 0, encryptedBytes.Length)
    ts.FlushFinalBlock()
    ' Convert the plaintext stream to a string.  
    Return System.Text.Encoding.Unicode.GetString(m_stream.ToArray)
  End Function

End Class
