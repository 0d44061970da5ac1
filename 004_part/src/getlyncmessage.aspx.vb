''' <summary>
''' Hands out one due outbox message per request as plain text. Page_PreInit reads the query string
''' and writes whatever GetPendingLyncMessage returns: MIME text, "No Messages", "No Records", or
''' text starting "Error:". That function authenticates the user and selects the lowest-numbered row
''' for the user's organization with Status 250 and a ScheduledDate before now. It deletes that row
''' under a shared lock before returning its Mime column.
''' </summary>
Public Class getlyncmessage
    Inherits System.Web.UI.Page

    Private UserName As String = ""
    Private Password As String = ""
    Private ComputerName As String = ""
    Private Shared ReadOnly OutBoxLock As New Object

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        ' @module_name:   Page_PreInit
        ' @parameters:    sender as Object
        '                 e as EventArgs
        ' @returns:       n/a
        ' @description:   Writes the next pending message

        On Error Resume Next

        UserName = GetQS("username")
        Password = GetQS("password")
        ComputerName = GetQS("nodename")

        Response.ContentType = "text/plain"
        Response.Write(GetPendingLyncMessage(UserName, Password))
        Response.End()

    End Sub
#Region "Methods"
    Private Function GetPendingLyncMessage(ByVal MyUserName As String, ByVal MyPassword As String) As String

        ' @function_name: GetPendingLyncMessage
        ' @parameters:    MyUserName as String
        '                 MyPassword as String
        ' @returns:       String
        ' @description:   Takes the next pending message from the outbox

        Try
            If InitSettings(True) Then
                Dim SQL As String
                If MyUserName.Length = 0 Then
                    Return "Error:You must specify your username"
                End If

                Dim User As clsUser = MetaGetUser(MyUserName, MyPassword)
                If User Is Nothing Then
                    Return "Error:Access Denied"
                End If

                ' A DBServerType of 99 gets the LIMIT 1 form and every other value gets TOP 1.
                ' Single quotes in OrganizationID are doubled so the value stays inside its string
                ' literal.
                If DBServerType = 99 Then
                    SQL = "SELECT * FROM OutBox WHERE (AccountID='" & Replace(User.OrganizationID, "'", "''") & "') AND (Status=250) AND (ScheduledDate < " & SELECTNow() & ") ORDER BY RecordNo LIMIT 1"
                Else
                    SQL = "SELECT TOP 1 * FROM OutBox WHERE (AccountID='" & Replace(User.OrganizationID, "'", "''") & "') AND (Status=250) AND (ScheduledDate < " & SELECTNow() & ") ORDER BY RecordNo"
                End If
                ' OutBoxLock is Shared, so the select and the delete run as one step across all
                ' requests in this process, and two requests cannot both take the same row.
                ' Returning from inside the block still releases the lock.
                SyncLock OutBoxLock
                    Dim DR As DataRow = GetMessageStoreDataRow(SQL)
                    If DR Is Nothing Then
                        Return "No Messages"
                    End If

                    Dim RecordNo As Integer = CInt(DR("RecordNo"))
                    If RecordNo > 0 Then
                        'Delete it from the outbox
                        ExecuteMessageStoreSQL("DELETE FROM Outbox WHERE RecordNo=" & RecordNo.ToString)
                        Return CStr(DR("Mime"))
                    Else
                        Return "No Records"
                    End If
                End SyncLock
            Else
                Return "Error:Could not init"
            End If

        Catch ex As Exception
            Return "Error:" & Err.Description
        End Try

    End Function

    Private Function SELECTNow() As String
        If DBServerType <> 99 Then
            ' Both branches use local time on a 24-hour clock; this branch wraps it in the { ts
            ' '...' } escape, and the other wraps it in plain quotes.
            SELECTNow = "{ ts '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'}"
        Else
            SELECTNow = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"

        End If
    End Function

    Private Function GetQS(ByVal Key As String) As String
        ' @function_name: GetQS
        ' @parameters:    Key as String
        ' @returns:       String
        ' @description:   returns a value from the querystring
        On Error Resume Next

        Dim Value As String = ""

        ' Unlike GetQS in the other pages, the value is returned without URL-decoding or
        ' HTML-encoding.
        If Request.QueryString.Keys.Count > 0 Then
            Value = Request.QueryString(Key).ToString
            If Value Is Nothing Then Value = ""
        End If
        Return Value
    End Function

#End Region
End Class
