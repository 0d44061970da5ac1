Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Net.HttpWebRequest
Imports System.Windows

Namespace Helpers
Public Class HashHelper

    ''' <summary>
    ''' Encrypt and Decrypt share this single TripleDES instance, and each call sets its Key and
    ''' Mode first, so the provider always holds the settings from the most recent call.
    ''' </summary>
    Private DES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
    Private MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

    ''' <summary>
    ''' ASCII encoding turns any non-ASCII character into '?', so different non-ASCII keys can give
    ''' the same 16-byte digest, and TripleDES takes those 16 bytes as its key.
    ''' </summary>
    Public Function MD5Hash(ByVal value As String) As Byte()
        Return MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(value))
    End Function

    Public Function HashPassword(ByVal username As String, ByVal password As String) As String
        Dim msg() As Byte
        Dim sha512Arg As New System.Security.Cryptography.SHA512Managed
        ' Joining the username, a fixed separator and the password means the same password stored
        ' under two usernames gives different hashes. The 64-byte SHA-512 digest becomes an
        ' 88-character Base64 string.
        msg = sha512Arg.ComputeHash(System.Text.Encoding.UTF8.GetBytes(username & "|ovwHzCz9ps|" & password))
        Return Convert.ToBase64String(msg)

    End Function

    Public Function PasswordMatch(ByVal UserName As String, ByVal Password As String, ByVal SettingsPassword As String) As Boolean
        Dim test As String = HashPassword(UserName, Password)

        ' This is an exact, case-sensitive comparison of two Base64 strings.
        If SettingsPassword = test Then
            Return True
        End If

        Return False
    End Function

    Public Function Encrypt(ByVal stringToEncrypt As String, ByVal key As String) As String
        DES.Key = MD5Hash(key & "|ovwHzCz9ps|")
        ' In ECB mode no IV is used, so the same text and key always give the same ciphertext.
        ' Decrypt must set the same key derivation and mode to reverse it.
        DES.Mode = CipherMode.ECB
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)
        Return Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))
    End Function

    Public Function Decrypt(ByVal encryptedString As String, ByVal key As String) As String
        Try
            DES.Key = MD5Hash(key & "|ovwHzCz9ps|")
            DES.Mode = CipherMode.ECB
            Dim buffer As Byte() = Convert.FromBase64String(encryptedString)

            ' Empty Base64 input returns an empty string without running the decryptor.
            If buffer.Length = 0 Then
                Return String.Empty
            End If

            Return Encoding.UTF8.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Catch ex As Exception
            ' Bad Base64 or a wrong key both end up here. The user sees a message box and the
            ' method returns empty, the same result as an empty plaintext.
            MessageBox.Show("Invalid Key", "Decryption Failed", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Return String.Empty
    End Function

End Class
End Namespace
