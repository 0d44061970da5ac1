''' <summary>
''' Sends one attachment of a stored email to the browser as a file download. Page_Load splits the
''' id query value into an organization ID and a guid and reads the attachment index. SaveAttachment
''' loads the message MIME through SharedGlobals.GetMessageMime with the recordno value and extracts
''' the attachment's name and bytes. It gets a content type for the extension from GetMIMEType,
''' which searches the registry's MIME database. Failures show in lblError instead of a download.
''' </summary>
Public Class viewmessageattachment
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents linkAttachment As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

#Region "Variables"

    Private Guid As String = ""
    Private OrgID As String = ""
    Private AttachmentNo As Integer = 0

#End Region

#Region "Properties"

#End Region

#Region "Methods"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ID = GetQS("id")
        If ID.Length > 0 Then
            ' The first ten characters are the organization ID and the rest is the guid; a
            ' 42-character id gives OrgID from characters 1–10 and Guid from characters 11–42.
            OrgID = Mid(ID, 1, 10)
            Guid = Mid(ID, 11)
            ' Val reads a leading number, so "2x" gives 2, and a missing or non-numeric n gives 0.
            AttachmentNo = CInt(Val(GetQS("n")))
            SaveAttachment()
        End If
    End Sub

    Private Sub SaveAttachment()
        ' @module_name:   SaveAttachment
        ' @parameters: n/a
        ' @returns:    n/a
        ' @description:   Saves the specified attachment
        Try
            Dim email As New Chilkat.Email()
            email.SetFromMimeText(SharedGlobals.GetMessageMime(Guid, OrgID, CInt(Val(GetQS("recordno")))))

            If email.NumAttachments > 0 Then
                Dim FileName As String = email.GetAttachmentFilename(AttachmentNo)
                Dim Data() As Byte = email.GetAttachmentData(AttachmentNo)
                Dim iPos As Integer
                Dim contentType As String = ""

                ' The classic example would be a file named c:\abc\notes.txt.
                ' The filename extension, denoting that the file contains text,
                ' is "txt"
                iPos = 0
                ' InStrRev finds the last dot: "report.final.PDF" gives 13, so the extension is
                ' "pdf". Without a dot, contentType stays empty.
                iPos = InStrRev(FileName, ".")
                If iPos > 0 Then
                    contentType = Mid(FileName, iPos + 1).ToLower
                End If
                ' Clear drops any page output buffered so far, so the response carries only the
                ' attachment bytes.
                Response.Clear()
                Response.AddHeader("Content-Disposition", "attachment; filename=""" & FileName & """")
                Response.AddHeader("Content-Length", Data.Length.ToString)
                Response.ContentType = GetMIMEType(contentType)
                Response.BinaryWrite(Data)
                Response.End()
            Else
                lblError.Text = "No attachment in mime"
            End If

        Catch
            lblError.Text = "Error: " & Err.Description
        End Try
    End Sub

    Public Function GetMIMEType(Ext As String) As String
        Try
            '. Build PermissionSet. This is only needed once.
            Dim PSet As New System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, "\\HKEY_CLASSES_ROOT")
            Dim OClassesRoot As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot
            ' Each subkey here is named by a content type and may hold an Extension value, so the
            ' loop maps an extension back to a subkey name.
            Using ODatabase As Microsoft.Win32.RegistryKey = OClassesRoot.OpenSubKey("MIME\Database\Content Type")

                GetMIMEType = "application/octet-stream"
                ' "PDF" becomes ".pdf"; because Ext always starts with a dot, a subkey with no
                ' Extension value never matches.
                Ext = "." & Ext.ToLower


                Dim RegKeyMime As Microsoft.Win32.RegistryKey
                Dim Key As String

                For Each Key In ODatabase.GetSubKeyNames
                    RegKeyMime = OClassesRoot.OpenSubKey("MIME\Database\Content Type\" & Key)
                    Try
                        ' The first match ends the search, and the Finally closes each opened
                        ' subkey, including the matching one.
                        If LCase(RegKeyMime.GetValue("Extension")) = Ext Then
                            GetMIMEType = Key
                            Exit For
                        End If
                    Finally
                        If RegKeyMime IsNot Nothing Then RegKeyMime.Close()
                    End Try

                Next Key
            End Using
        Catch
            GetMIMEType = "application/octet-stream"
        End Try

    End Function

    Private Function GetQS(ByVal Key As String) As String
        ' @function_name: GetQS
        ' @parameters:    Key as String
        ' @returns:       String
        ' @description:   returns a value from the querystring
        On Error Resume Next

        Dim Value As String = ""

        If Request.QueryString.Keys.Count > 0 Then
            Value = Request.QueryString(Key).ToString
            If Value Is Nothing Then Value = ""
            If Value.Length > 0 Then
                Value = System.Web.HttpUtility.UrlDecode(Value)
                Value = System.Web.HttpUtility.HtmlEncode(Value)
            End If
        End If
        Return Value
    End Function
#End Region


End Class
