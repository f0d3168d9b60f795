' Provides static helpers for reversible string encryption and for one-way hashing.
' EncryptTripleDES and DecryptTripleDES work as a pair: both turn the key string into the same
' Triple DES key through MD5 and use ECB mode, so only the same key string decrypts what was
' encrypted. CreateKey builds random hex strings through BytesToHexString. The MD5, SHA1 and
' SHA256 functions hash UTF-8 bytes and return Base64, and their results cannot be turned back
' into the input.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Net.Mail

Public Class Crypt


#Region "3DES(MD5 Key)"

    '-------------------------------------------------------------------------------
    ' 機能   :encryptString3DES
    ' 備考   :文字列を暗号化
    '-------------------------------------------------------------------------------
    Public Shared Function EncryptTripleDES(ByVal sKey As String, ByVal sIn As String) As String

        ' 3DES暗号化サービスを提供するプロバイダのインスタンスを作成
       Dim cryptProvider As New TripleDESCryptoServiceProvider

        Dim cipher As ICryptoTransform

        ' MD5 yields 16 bytes, which Triple DES accepts as a key, so a key string of any length
        ' maps to this fixed size.
        Dim md5 As New MD5CryptoServiceProvider

        ' 暗号化キーを作成
        cryptProvider.Key = md5.ComputeHash(Encoding.ASCII.GetBytes(sKey))

        ' CipherMode プロパティを設定
        cryptProvider.Mode = CipherMode.ECB

        ' 新しい ICryptoTransform インターフェイスを作成し、
        ' 指定されたキーを使用して、
        ' 暗号化オブジェクトを返します。
        cipher = cryptProvider.CreateEncryptor()
        ' Encoding.ASCII turns each non-ASCII character into '?', so only ASCII text survives a
        ' round trip; with default padding, 5 input bytes become 8 and then 12 Base64 characters.
        Dim bytIn As Byte()

        ' 文字列をバイト値にエンコードします
        bytIn = Encoding.ASCII.GetBytes(sIn)

        ' Cipher を使用して文字を変換します
        ' 暗号化したバイト値を Base64 文字列にして返します
        Return Convert.ToBase64String(cipher.TransformFinalBlock(bytIn, 0, bytIn.Length))

    End Function

    '-------------------------------------------------------------------------------
    ' 機能   :decryptString3DES
    ' 備考   :文字列を復号化
    '-------------------------------------------------------------------------------
    Public Shared Function DecryptTripleDES(ByVal sKey As String, ByVal sOut As String) As String

        ' 3DES暗号化サービスを提供するプロバイダのインスタンスを作成
        Dim cryptProvider As New TripleDESCryptoServiceProvider
        ' Only the key string used to encrypt gives the right key; another string usually fails
        ' the padding check and throws a CryptographicException.
        Dim decipher As ICryptoTransform
        ' MD5CryptoServiceProvider オブジェクトをインスタンス化します
        Dim md5 As New MD5CryptoServiceProvider
        ' 暗号化キーを作成
        cryptProvider.Key = md5.ComputeHash(Encoding.ASCII.GetBytes(sKey))


        '' CipherMode プロパティを設定
        cryptProvider.Mode = CipherMode.ECB

        '' 指定されたキーを使用して、
        '' 復号オブジェクトを返す
        decipher = cryptProvider.CreateDecryptor()
        ' Text that is not valid Base64 makes FromBase64String throw a FormatException.
        Dim bytOut As Byte()

        '' 文字列を Base64 からデコードしてから復号化
        bytOut = Convert.FromBase64String(sOut)

        ' Cipher を使用して文字を変換します
        Return Encoding.ASCII.GetString(decipher.TransformFinalBlock(bytOut, 0, bytOut.Length))

    End Function

    '-------------------------------------------------------------------------------
    ' 機能   :createKey
    ' 備考   :Keyの作成
    '-------------------------------------------------------------------------------
    Public Shared Function CreateKey(ByVal bytes As Integer) As String
        ' Each byte gives two uppercase hex characters, so CreateKey(16) returns 32 characters;
        ' bytes = 0 gives an empty array and an empty string.
        Dim rng As New RNGCryptoServiceProvider()
        Dim binary(bytes - 1) As Byte
        rng.GetBytes(binary)
        Return BytesToHexString(binary)
    End Function

    '-------------------------------------------------------------------------------
    ' 機能   :BytesToHexString
    ' 備考   :BytesToHexString
    '-------------------------------------------------------------------------------
    Private Shared Function BytesToHexString(ByVal bytes() As Byte) As String
        Dim chars As New StringBuilder(64)
        Dim i As Integer
        For i = 0 To bytes.Length - 1
            ' X2 pads each byte to two digits, so 10 becomes "0A".
            chars.Append(String.Format("{0:X2}", bytes(i)))
        Next
        Return chars.ToString()
    End Function
#End Region

#Region "MD5"

    '-------------------------------------------------------------------------------
    ' 機能   :EncryptMD5
    ' 備考   :文字列を暗号化(MD5)
    '-------------------------------------------------------------------------------
    Public Shared Function EncryptMD5(ByVal PlainText As String) As String

        ' The 16-byte digest becomes 24 Base64 characters.
        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainText)
        Dim md5 As New MD5CryptoServiceProvider

        Dim byteMD5 As Byte() = md5.ComputeHash(byteSource)

        Return Convert.ToBase64String(byteMD5)

    End Function
#End Region

#Region "SHA1"

    '-------------------------------------------------------------------------------
    ' 機能   :EncryptSHA1
    ' 備考   :文字列を暗号化(SHA1)
    '-------------------------------------------------------------------------------
    Public Shared Function EncryptSHA1(ByVal PlainText As String) As String
        ' The 20-byte digest becomes 28 Base64 characters.
        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainText)
        Dim sha1 As New SHA1CryptoServiceProvider
        Dim byteSHA1 As Byte() = sha1.ComputeHash(byteSource)
        Return Convert.ToBase64String(byteSHA1)

    End Function
#End Region

#Region "SHA256"
    '-------------------------------------------------------------------------------
    ' 機能   :EncryptSHA256
    ' 備考   :文字列を暗号化(SHA256)
    '-------------------------------------------------------------------------------
    Public Shared Function EncryptSHA256(ByVal PlainText As String) As String

        ' The 32-byte digest becomes 44 Base64 characters.
        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainText)
        Dim sha256 As New SHA256CryptoServiceProvider

        Dim byteSHA256 As Byte() = sha256.ComputeHash(byteSource)

        Return Convert.ToBase64String(byteSHA256)

    End Function

#End Region

End Class
