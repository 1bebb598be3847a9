Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Public Class AES_versschlüsseln
    ''' <summary>
    ''' Derives the key from the MD5 hash of the UTF-8 password, which is 16 bytes and so gives
    ''' AES-128. The result is Base64 of the IV followed by the ciphertext, and Entschlüsseln
    ''' depends on exactly that layout.
    ''' </summary>
    Public Function Verschlüsseln(ByVal text As String, ByVal passwort As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim hash() As Byte = Hash_MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(passwort))
        Hash_MD5.Clear()
        AES.Key = hash
        ' A fresh random IV on each call makes the same text encrypt differently each time. It is
        ' written unencrypted ahead of the cipher bytes so the decryptor can read it back.
        AES.GenerateIV()
        Dim IV() As Byte = AES.IV
        Dim ms As New MemoryStream
        ms.Write(IV, 0, IV.Length)
        Dim cs As New CryptoStream(ms, AES.CreateEncryptor(), CryptoStreamMode.Write)
        Dim text_ As Byte() = Encoding.UTF8.GetBytes(text)
        cs.Write(text_, 0, text_.Length)
        ' Writes the padded last block. It must run before ms.ToArray, or the final block would be
        ' missing. For example, a 5-byte text gives 16 IV bytes plus 16 cipher bytes, which is 32
        ' bytes or 44 Base64 characters.
        cs.FlushFinalBlock()
        Verschlüsseln = Convert.ToBase64String(ms.ToArray)
        cs.Close()
        AES.Clear()
    End Function
    ''' <summary>
    ''' Reverses Verschlüsseln with the same MD5-derived key. Any failure, such as invalid Base64 or
    ''' a wrong password that breaks the padding, is caught and yields "".
    ''' </summary>
    Public Function Entschlüsseln(ByVal text As String, ByVal passwort As String) As String
        Try
            Dim AES As New System.Security.Cryptography.RijndaelManaged
            ' 16 bytes is the IV length Verschlüsseln writes, matching Rijndael's default 128-bit
            ' block.
            Dim IV_len As Integer = 16
            Dim Hash_MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim hash() As Byte = Hash_MD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(passwort))
            Hash_MD5.Clear()
            Dim data As Byte() = Convert.FromBase64String(text)
            Dim ms As New MemoryStream(data)
            Dim IV(IV_len - 1) As Byte
            ms.Read(IV, 0, IV_len)
            AES.IV = IV
            AES.Key = hash
            Dim cs As New CryptoStream(ms, AES.CreateDecryptor(), CryptoStreamMode.Read)
            ' VB array bounds are inclusive, so the buffer holds ms.Length - 16 + 1 bytes, which
            ' is never less than the plaintext. For example, 32 bytes of data give a 17-byte
            ' buffer, and Read reports 5 bytes, so only those are decoded.
            Dim text_(CInt(ms.Length) - IV_len) As Byte
            Dim Anzahl As Integer = cs.Read(text_, 0, text_.Length)
            Entschlüsseln = System.Text.Encoding.UTF8.GetString(text_, 0, Anzahl)
            cs.Close()
            AES.Clear()
        Catch ex As Exception
            Entschlüsseln = ""
        End Try
    End Function
    ''' <summary>
    ''' Creates the folder if it is missing, then returns the decrypted file content, decrypted with
    ''' a fixed password literal. It returns "" when the file does not exist or decryption fails.
    ''' </summary>
    Public Function datei_lesen(pfad As String) As String
        If Not Directory.Exists(Path.GetDirectoryName(pfad)) Then Directory.CreateDirectory(Path.GetDirectoryName(pfad))
        If File.Exists(pfad) Then
            Dim fs As New FileStream(pfad, FileMode.Open)
            Dim sr As New StreamReader(fs)

            Dim text As String = Entschlüsseln(sr.ReadToEnd, "ENCRYPTION_PASSWORD_PLACEHOLDER")
            sr.Close()
            Return text
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Stores inhalt encrypted with the same literal that datei_lesen uses. A failed delete is
    ''' ignored, since FileMode.Create truncates or creates the file anyway.
    ''' </summary>
    Public Sub datei_schreiben(pfad As String, inhalt As String)
        If Not Directory.Exists(Path.GetDirectoryName(pfad)) Then Directory.CreateDirectory(Path.GetDirectoryName(pfad))
        If File.Exists(pfad) Then
            Try
                File.Delete(pfad)
            Catch ex As Exception

            End Try

        End If
        Dim fs As New FileStream(pfad, FileMode.Create)
        Dim sw As New StreamWriter(fs)
        sw.Write(Verschlüsseln(inhalt, "ENCRYPTION_PASSWORD_PLACEHOLDER"))
        sw.Close()
    End Sub
End Class
