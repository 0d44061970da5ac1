' Returns one stored email as MIME text to an authenticated user, looked up by record number in
' the SentItems or MessageStore table. PreInit parses the query string into fields and calls
' GetMessage. GetMessage checks the user and rejects rows from another organization unless the
' user is an admin. It then rebuilds the message with the Chilkat Email object and adds processing
' headers and a log attachment. Preview mode replaces attachments with a header that lists their
' names and sizes, using FormatFileSize. Errors are returned as "Error:" text.
Imports System.Web
Imports Microsoft.VisualBasic
Imports Chilkat

Public Class getmessage
    Inherits System.Web.UI.Page
    Dim UserName As String = ""
    Dim Password As String = ""
    Dim FolderID As String = ""
    Dim RecordNo As Integer = 0
    Dim Preview As Boolean = False
    Dim SentItem As Boolean = False

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        On Error Resume Next
        UserName = GetQS("username")
        Password = GetQS("password")
        FolderID = GetQS("folderid")
        RecordNo = Val(GetQS("recordno"))
        Dim prev As String = GetQS("preview")
        ' Only the first character is tested, case-insensitively, so "yes" or "Y" turns preview
        ' on, while "no" or an absent parameter leaves it False.
        If prev.Length > 0 Then Preview = (Mid(prev, 1, 1).ToLower = "y")
        prev = GetQS("sentitem")
        If prev.Length > 0 Then SentItem = (Mid(prev, 1, 1).ToLower = "y")
        Response.ContentType = "text/plain"
        Response.Write(GetMessage(UserName, Password, FolderID, RecordNo))
        Response.End()
    End Sub

    Public Function GetMessage(ByVal UserName As String, ByVal Password As String, ByVal FolderID As String, ByVal RecordNo As Integer) As String
        Try
            If InitSettings(True) Then
                Dim Body As String = ""
                Dim BlobName As String = ""
                Dim BlobURL As String = ""
                Dim sServer As String = Request.Url.AbsoluteUri

                ' RecordNo is 0 when the parameter is missing or not numeric, because Val produces
                ' 0.
                If RecordNo = 0 Then
                    Return "Error:No record number"

                ElseIf UserName.Length = 0 Then
                    Return "Error:No username"

                Else
                    Dim ThisUser As clsUser = MetaGetUser(UserName, Password)
                    If ThisUser Is Nothing Then Return "Error:Access Denied"
                    ' The record number is an Integer turned into text, so only its digits and
                    ' sign reach the SQL.
                    Dim R As DataRow = GetMessageStoreDataRow("SELECT * FROM " & IIf(SentItem, "SentItems", "MessageStore") & " WHERE RecordNo=" & RecordNo.ToString)
                    If R Is Nothing Then Return "Error:Message does not exist"

                    ' The stored organization ID is trimmed before comparing, so padded column
                    ' values still match. Admins skip the check.
                    If (R.Item("OrganizationID").ToString.Trim = ThisUser.OrganizationID) Or ThisUser.Admin Then
                        Dim Message As New Email
                        If SentItem Then
                            ' Sent items are loaded directly from their stored MIME text and skip
                            ' all the header and log additions below.
                            Message.SetFromMimeText(CStr(R.Item("Mine")))
                        Else
                            Dim ProcessedDate As Date = R.Item("ProcessedDate")
                            Dim utf8enc As New System.Text.UTF8Encoding
                            Dim TriggerError As String = ""
                            Dim ViewGuid As String = ""

                            If R.Item("HasFullBody") = True Then
                                Body = CStr(R.Item("Headers"))
                                ' This makes the header block end in a newline, so the CRLF added
                                ' next forms the blank line that separates headers from body.
                                If Asc(Mid(Body, Body.Length, 1)) <> 10 Then Body &= vbCrLf
                                Message.SetFromMimeText(Body & vbCrLf & R.Item("Body"))
                                ' When the headers name a blob, the message from GetMessageBlob is
                                ' returned as it is, without the Email2DB headers or log. An empty
                                ' result falls back to the database copy.
                                BlobName = Message.GetHeaderField("Email2DBBlobName")
                                BlobURL = Message.GetHeaderField("Email2DBBlobURL")
                                If BlobName IsNot Nothing Then
                                    If (BlobName.Length > 0) And (BlobURL.Length > 0) Then
                                        Dim MimeFromBlob As String = GetMessageBlob(Message, BlobName, BlobURL)
                                        If MimeFromBlob.Length > 0 Then Return MimeFromBlob
                                    End If
                                End If
                            Else
                                ' Without a stored body, a minimal header set is built from the
                                ' columns, so the client still gets parseable MIME with a note as
                                ' its body.
                                Body = "From: " & R.Item("FromAddress") & vbCrLf & "To: " & R.Item("ToAddress") & vbCrLf & "Subject: " & R.Item("Subject") & vbCrLf &
                                       "Date: " & Format(R.Item("MessageDate"), "dd MMM yyyy HH:mm:ss") & vbCrLf
                                Message.SetFromMimeText(Body & vbCrLf & "Full body text not stored in Message Store.")
                            End If
                            Message.AddHeaderField("Email2DB-ProcessedDate", Format(ProcessedDate, "yyyy-MM-dd HH:mm:ss"))
                            Message.AddHeaderField("Email2DB-TriggerMatch", IIf(R.Item("TriggerMatch") = True, "Y", "N"))
                            Message.AddHeaderField("Email2DB-TriggerSuccess", IIf(R.Item("TriggerSuccess") = True, "Y", "N"))

                            If Not Preview Then
                                ' A full view attaches the processing log for this record as UTF-8
                                ' text, built by GetMessageLogs from the record number and UID.
                                Message.AddDataAttachment2("Email2DBProcessLog.log", utf8enc.GetBytes(GetMessageLogs(R.Item("RecordNo"), R.Item("UID"))), "text/plain")

                                TriggerError = R.Item("TriggerError")
                                If TriggerError Is Nothing Then TriggerError = ""
                                ' The Guid column can be DBNull, so it is tested before reading,
                                ' because converting DBNull to String would throw.
                                If R.IsNull("Guid") Then ViewGuid = "" Else ViewGuid = R.Item("Guid")
                                If ViewGuid Is Nothing Then ViewGuid = ""
                                If TriggerError.Length > 0 Then Message.AddHeaderField("Email2DB-TriggerError", TriggerError)
                                ' The view ID header is the organization ID followed directly by
                                ' the guid.
                                If ViewGuid.Length > 0 Then Message.AddHeaderField("Email2DB-ViewID", R.Item("OrganizationID") & ViewGuid)
                            End If

                            Message.RemoveHeaderField("X-Mailer")
                            Message.RemoveHeaderField("X-MimeOLE")
                        End If

                        ' Preview also applies to sent items, since this block is outside the
                        ' SentItems branch.
                        If Preview Then
                            If (Message.NumAttachments > 0) Then
                                Dim Attachments As String = ""
                                For A As Integer = 0 To Message.NumAttachments - 1
                                    Attachments = Attachments & Message.GetAttachmentFilename(A) & " (" & FormatFileSize(Message.GetAttachmentSize(A)) & "), "
                                Next
                                ' Names and sizes are collected before DropAttachments, because
                                ' afterwards the attachments are gone.
                                Message.DropAttachments()
                                Message.DropRelatedItems()
                                ' This removes the trailing ", " after the last entry, for example
                                ' "a.pdf (12K), b.txt (300Bytes), " becomes "a.pdf (12K), b.txt
                                ' (300Bytes)".
                                Attachments = Mid(Attachments, 1, Attachments.Length - 2)
                                Message.AddHeaderField("Email2DB-Attachments", Attachments)
                            End If
                        End If
                        Return Message.GetMime()
                    Else
                        Return "Error:Invalid Organization ID"
                    End If

                End If


            Else
                Return "Error:Not Configured"
            End If

        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        GetQS = ""
        If Request.QueryString.Keys.Count > 0 Then
            GetQS = CStr(Request.QueryString.Item(Key).ToString)
            If GetQS Is Nothing Then GetQS = ""
        End If
    End Function

    ''' <summary>
    ''' The thresholds are strictly greater than, so exactly 1048576 bytes takes the K branch as
    ''' "1024K", and 1572864 bytes gives 1.5, shown as "1.50Mb". Any error returns an empty string.
    ''' </summary>
    Public Function FormatFileSize(ByVal FileSize As Long) As String
        On Error GoTo L0
        Dim Size As String
        If FileSize > 1048576 Then
            Dim FSize As Single
            FSize = FileSize / 1048576
            Size = Format(FSize, "###.00") & "Mb"
        Else
            If FileSize > 1024 Then
                Dim FSize As Single
                FSize = FileSize / 1024
                Size = Format(FSize, "###") & "K"
            Else
                ' Str puts a leading space before positive numbers, so 300 gives " 300Bytes" here.
                Size = Str(FileSize) & "Bytes"
            End If
        End If
        ' Trim removes that leading space, giving "300Bytes".
        Return Trim(Size)

L0:
        Return ""

    End Function


End Class
