' Saves files posted in a form into the document root of a user who authenticates with
' query-string credentials, optionally under a sub-folder. It then renders an HTML list of the
' saved files into divContent. Each target path is checked with IsWithinFolder against the user's
' document root before SaveAs. The first failure ends the loop and shows its message, while files
' saved earlier stay on disk.
Imports System.Web
Imports Microsoft.VisualBasic

Public Class upload
    Inherits System.Web.UI.Page
    Dim UserName As String = ""
    Dim Password As String = ""
    Dim Folder As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If InitSettings(False) Then
                UserName = GetQS("username")
                ' The password is read raw rather than through GetQS, so it is neither URL-decoded
                ' nor HTML-encoded.
                Password = If(Request.QueryString.Item("password"), "")
                Folder = GetQS("folder")
                ' Check. If user not valid, exit/error message.
                Dim ThisUser As clsUser = MetaGetUser(UserName, Password)
                If ThisUser IsNot Nothing Then
                    ' Set Path to save, from the user's document root.
                    Dim Path As String = ThisUser.DocumentRoot
                    ' Get all the files which may exist in this posted form.
                    Dim uploadedFiles As System.Web.HttpFileCollection = Request.Files
                    Dim f As Integer
                    Dim Output As String = "<p>Uploaded Files</p><ol>"
                    ' Folder is appended with no separator inserted, so any separator between root
                    ' and folder must already be in one of them. For example, root C:\docs\ and
                    ' folder sub give C:\docs\sub.
                    If Folder.Length > 0 Then Path &= Folder
                    ' The trailing backslash lets the client file name be appended directly.
                    If Mid(Path, Path.Length, 1) <> "\" Then Path &= "\"
                    ' Loop through all the files uploaded in this form.
                    For f = 0 To uploadedFiles.Count - 1
                        Dim userPostedFile As HttpPostedFile = uploadedFiles.Item(f)
                        Dim fileData As System.IO.Stream = userPostedFile.InputStream
                        Dim fileBytes(userPostedFile.ContentLength) As Byte
                        fileData.Read(fileBytes, 0, userPostedFile.ContentLength)
                        ' The check covers the combined path, including the client-supplied file
                        ' name. Any ".." in the folder or the name that resolves outside the root
                        ' throws, and the Catch below reports it.
                        If Not IsWithinFolder(ThisUser.DocumentRoot, Path & userPostedFile.FileName) Then
                            Throw New System.UnauthorizedAccessException("Invalid file path")
                        End If
                        userPostedFile.SaveAs(Path & userPostedFile.FileName)
                        ' The list shows the folder-relative name and the length the client
                        ' reported.
                        Output &= "<li>" & Folder & userPostedFile.FileName & ": " & userPostedFile.ContentLength.ToString & " bytes</li>"
                    Next
                    Output &= "</ol>"
                    divContent.InnerHtml = Output
                Else
                    divContent.InnerHtml = "<p>Error: Access Denied</p>"
                End If
            Else
                divContent.InnerHtml = "<p>Error: Initializing</p>"
            End If
        Catch
            ' A single handler covers the whole loop, so a rejected file after earlier ones shows
            ' only this error, not the partial list.
            divContent.InnerHtml = "<p>Error: " & Err.Description & "</p>"
        End Try
    End Sub

    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        GetQS = ""
        If Request.QueryString.Keys.Count > 0 Then
            GetQS = CStr(Request.QueryString.Item(Key).ToString)
            If GetQS Is Nothing Then GetQS = ""
            If GetQS.Length > 0 Then
                GetQS = HttpUtility.UrlDecode(GetQS)
                GetQS = HttpUtility.HtmlEncode(GetQS)
            End If
        End If
    End Function

    Private Function IsWithinFolder(ByVal BaseFolder As String, ByVal Target As String) As Boolean
        ' An empty base falls back to ".", which GetFullPath resolves against the process's
        ' current directory.
        If BaseFolder Is Nothing OrElse BaseFolder.Length = 0 Then BaseFolder = "."
        Dim Root As String = System.IO.Path.GetFullPath(BaseFolder)
        ' The trailing separator stops a sibling such as "docs2" from matching "docs". The length
        ' check rejects the root itself, and case is ignored.
        If Not Root.EndsWith(System.IO.Path.DirectorySeparatorChar) Then Root &= System.IO.Path.DirectorySeparatorChar
        Dim Full As String = System.IO.Path.GetFullPath(Target)
        ' For example, C:\docs\..\x.txt resolves to C:\x.txt, which does not start with C:\docs\,
        ' so the upload is refused.
        Return Full.StartsWith(Root, StringComparison.OrdinalIgnoreCase) AndAlso Full.Length > Root.Length
    End Function
End Class
