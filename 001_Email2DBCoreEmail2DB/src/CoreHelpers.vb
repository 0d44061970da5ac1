Imports System.IO

Partial Public Module Core

    ' Key for the "enc:" values when the caller gives none; the web application reads its
    ' "{enc:}" connection strings with the same XOR scheme and key.
    Private Const EncStringKey As String = "connectstringenc"

    Public Function HTMLEntityEncode(ByVal Text As String) As String
        Return System.Net.WebUtility.HtmlEncode(Text)
    End Function

    Public Function HTMLEntityDecode(ByVal Text As String) As String
        Return System.Net.WebUtility.HtmlDecode(Text)
    End Function

    ''' <summary>Creates the folder (and its parents) when it does not exist yet.</summary>
    Public Sub CheckDir(ByVal Folder As String)
        Try
            If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
        Catch
            SystemError("CheckDir", Err.Description & " " & Folder)
        End Try
    End Sub

    ''' <summary>The default data folder, shared by all users of this machine.</summary>
    Public Function GetDDFPath() As String
        Return Application.CommonAppDataPath
    End Function

    ''' <summary>The data folder of the user running the client.</summary>
    Public Function GetDDFPathClient() As String
        Return Application.UserAppDataPath
    End Function

    Public Function URLEncode(ByVal Text As String) As String
        Return System.Web.HttpUtility.UrlEncode(Text)
    End Function

    Public Function URLDecode(ByVal Text As String) As String
        Return System.Web.HttpUtility.UrlDecode(Text)
    End Function

    ''' <summary>Base64 of the MD5 hash of the UTF-8 text (the form the web service compares).</summary>
    Public Function MD5Hash(ByVal Text As String, Optional ByVal Encoding As String = "Base64") As String
        Using MD5Obj As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return Convert.ToBase64String(MD5Obj.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Text)))
        End Using
    End Function

    ''' <summary>Compares two base64 strings, ignoring "=" padding and surrounding blanks.</summary>
    Public Function Base64Compare(ByVal String1 As String, ByVal String2 As String) As Boolean
        Return String1.Replace("=", "").Trim = String2.Replace("=", "").Trim
    End Function

    ''' <summary>Drops one leading &lt;[({ and one trailing &gt;])} from text longer than two characters.</summary>
    Public Function StripBrackets(ByVal Data As String) As String
        If Len(Data) > 2 Then
            If "<[({".Contains(Data.Chars(0)) Then Data = Mid(Data, 2)
            If ">])}".Contains(Data.Chars(Data.Length - 1)) Then Data = Mid(Data, 1, Len(Data) - 1)
        End If
        Return Data
    End Function

    ''' <summary>Deletes the file if it exists; a failure is reported only when ReportError is set.</summary>
    Public Sub KillFile(ByVal FileName As String, Optional ByVal ReportError As Boolean = False)
        Try
            If File.Exists(FileName) Then File.Delete(FileName)
        Catch
            If ReportError Then SystemError("KillFile", Err.Description & " " & FileName)
        End Try
    End Sub

    ''' <summary>XOR of the text with the key, as base64 so that it survives in XML.</summary>
    Public Function EncryptString(ByVal Text As String, ByVal Key As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(XorString(Text, Key)))
    End Function

    Public Function DecryptString(ByVal Text As String, ByVal Key As String) As String
        Return XorString(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text)), Key)
    End Function

    Private Function XorString(ByVal Text As String, ByVal Key As String) As String
        If Key.Length = 0 Then Key = EncStringKey
        Dim Chars() As Char = Text.ToCharArray
        For i As Integer = 0 To Chars.Length - 1
            Chars(i) = ChrW(AscW(Chars(i)) Xor AscW(Key.Chars(i Mod Key.Length)))
        Next
        Return New String(Chars)
    End Function

End Module
