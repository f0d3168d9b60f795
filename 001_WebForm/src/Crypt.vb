' Encrypts and decrypts strings with TripleDES and makes random hex keys. Both cipher methods
' derive the key the same way from the key string, so only that same string reverses an
' encryption. Ciphertext is passed around as Base64 text.
Imports System.Security.Cryptography
Imports System.Text

Public Class Crypt

    Public Shared Function EncryptTripleDES(ByVal sKey As String, ByVal sIn As String) As String
        Dim tDESalg As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        Dim hasher As New MD5CryptoServiceProvider
        ' Hashing the key string's ASCII bytes with MD5 gives 16 bytes, a key size TripleDES
        ' accepts, so a key string of any length works.
        tDESalg.Key = hasher.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        ' ECB mode uses no IV, so decryption needs only the key, and equal plaintexts encrypt to
        ' equal output.
        tDESalg.Mode = CipherMode.ECB
        Dim encryptor As ICryptoTransform = tDESalg.CreateEncryptor
        Dim buff As Byte() = UnicodeEncoding.ASCII.GetBytes(sIn)
        Return Convert.ToBase64String(encryptor.TransformFinalBlock(buff, 0, buff.Length))
    End Function

    Public Shared Function DecryptTripleDES(ByVal sKey As String, ByVal sOut As String) As String
        Dim tDESalg As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        Dim hasher As New MD5CryptoServiceProvider
        tDESalg.Key = hasher.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        tDESalg.Mode = CipherMode.ECB
        Dim decryptor As ICryptoTransform = tDESalg.CreateDecryptor
        Dim buff As Byte() = Convert.FromBase64String(sOut)
        Return ASCIIEncoding.ASCII.GetString(decryptor.TransformFinalBlock(buff, 0, buff.Length))
    End Function

    Public Shared Function CreateKey(ByVal bytes As Integer) As String

        Dim rng As New RNGCryptoServiceProvider()

        ' Buffer storage.
        Dim data(bytes - 1) As Byte

        ' Fill buffer.
        rng.GetBytes(data)

        ' Each byte becomes two uppercase hex digits, so CreateKey(16) returns 32 characters and
        ' CreateKey(0) returns an empty string.
        Return BytesToHexString(data)

    End Function

    Private Shared Function BytesToHexString(ByVal bytes() As Byte) As String

        Dim hexString As New StringBuilder(64)
        Dim counter As Integer

        For counter = 0 To bytes.Length - 1
            hexString.Append(String.Format("{0:X2}", bytes(counter)))
        Next

        Return hexString.ToString()

    End Function

End Class
