' Returns message-log lines as plain text for the caller's organization, either for one whole day
' or for the records after a given record number, so a client can load a day and then poll for
' newer entries. PreInit copies the query string into fields. LoadLogs authenticates the user,
' builds the organization filter in OrgWhere and then calls GetFirstLogs or GetNewLogs. Both
' append formatted rows to the shared Log builder, which PreInit writes out once. Errors are
' appended to the same text as "Error" lines instead of being raised.
Imports System.Text
Imports Microsoft.VisualBasic

Public Class getlogs
    Inherits System.Web.UI.Page
    Dim UserName As String = ""
    Dim Password As String = ""
    Dim ForDate As String = ""
    Dim RecordNo As Integer = 0
    ''' <summary>
    ''' Every method appends its output and its error text here, and nothing is cleared, so partial
    ''' results can come before an error line.
    ''' </summary>
    Dim Log As New StringBuilder()
    Dim ThisUser As clsUser
    Dim OrgWhere As String = ""

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        On Error Resume Next
        UserName = GetQS("username")
        Password = GetQS("password")
        ForDate = GetQS("fordate")
        ' Val gives 0 for a missing or non-numeric value, and 0 selects the day-based query in
        ' LoadLogs.
        RecordNo = Val(GetQS("recordno"))
        LoadLogs()
        Response.ContentType = "text/plain"
        Response.Write(Log.ToString)
        Response.End()
    End Sub

    Private Sub LoadLogs()
        Try
            If InitSettings(True) Then
                If UserName.Length = 0 Then Log.Append("Error:No username") : Exit Sub
                ThisUser = MetaGetUser(UserName, Password)
                If ThisUser Is Nothing Then Log.Append("Error:Access Denied") : Exit Sub
                If ThisUser.Admin Then
                    ' Admins also see rows whose organization ID is empty. Single quotes are
                    ' doubled so the ID stays inside the SQL literal, for example A'B becomes
                    ' 'A''B'.
                    OrgWhere = " AND OrganizationID IN ('" & Replace(ThisUser.OrganizationID, "'", "''") & "','')"
                Else
                    OrgWhere = " AND OrganizationID = '" & Replace(ThisUser.OrganizationID, "'", "''") & "'"
                End If

                ' With no date given, today's date is used.
                If ForDate.Length = 0 Then ForDate = Format(Now.Date, "yyyy-MM-dd")

                If RecordNo = 0 Then
                    If Not IsDate(ForDate) Then Log.Append("Error:Invalid date") : Exit Sub
                    ' Rewriting the date as yyyy-MM-dd gives the literal form that the BETWEEN
                    ' bounds in GetFirstLogs are built around.
                    ForDate = Format(CDate(ForDate), "yyyy-MM-dd")
                    ' Main-server rows (NodeType=0) are all appended before rows from other nodes,
                    ' so the two groups are not interleaved by record number.
                    GetFirstLogs(True)
                    GetFirstLogs(False)
                Else
                    GetNewLogs(RecordNo)
                End If
            Else
                Log.Append("Error:Could Not Init")
            End If
        Catch
            Log.Append("Error:" & Err.Description)
        End Try
    End Sub

    Private Function GetFirstLogs(Optional MainServer As Boolean = False) As Long
        Try
            Dim SQL As String
            ' Server type 99 takes a trailing LIMIT clause and the other types take TOP. Both
            ' forms keep the same 2000-row cap.
            If DBServerType = 99 Then
                SQL = "SELECT * FROM MessageLog WHERE " & IIf(MainServer, "NodeType=0", "NodeType>0") & " AND DateStamp BETWEEN '" & ForDate & " 00:00:00' AND '" & ForDate & " 23:59:59'" & OrgWhere & " ORDER BY RecordNo DESC LIMIT 2000"
            Else
                SQL = "SELECT TOP 2000 * FROM MessageLog WHERE " & IIf(MainServer, "NodeType=0", "NodeType>0") & " AND DateStamp BETWEEN '" & ForDate & " 00:00:00' AND '" & ForDate & " 23:59:59'" & OrgWhere & " ORDER BY RecordNo DESC"
            End If
            Dim Messages As DataTable = GetMessageStoreDataTable(SQL)
            Dim R As DataRow
            Dim i As Long
            ' The query fetches the newest 2000 rows in descending RecordNo order. Walking the
            ' table backwards emits them oldest first, which matches the ascending order of
            ' GetNewLogs.
            For i = Messages.Rows.Count - 1 To 0 Step -1
                R = Messages.Rows.Item(i)
                Log.Append(GetLogLine(R))
            Next
            Return Messages.Rows.Count
        Catch
            Log.Append("Error GetFirstLogs:" & Err.Description)
            Return 0
        End Try
    End Function

    Private Function GetNewLogs(FromRecordNo As Long) As Long
        Try
            Dim SQL As String
            If DBServerType = 99 Then
                ' Only records after FromRecordNo are read, in ascending order and at most 1000
                ' per call, so a client can pass the last RecordNo it received to continue.
                SQL = "SELECT * FROM MessageLog WHERE RecordNo>" & FromRecordNo.ToString & OrgWhere & " ORDER BY RecordNo LIMIT 1000"
            Else
                SQL = "SELECT TOP 1000 * FROM MessageLog WHERE RecordNo>" & FromRecordNo.ToString & OrgWhere & " ORDER BY RecordNo"
            End If
            Dim Messages As DataTable = GetMessageStoreDataTable(SQL)
            For Each R As DataRow In Messages.Rows
                Log.Append(GetLogLine(R))
            Next
            Return Messages.Rows.Count
        Catch
            Log.Append("Error GetNewlogs:" & Err.Description)
            Return 0
        End Try
    End Function

    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        GetQS = ""
        ' A missing key leaves the empty string. Unlike the decoding variants, this version
        ' returns the value without URL-decoding or HTML-encoding it.
        If Request.QueryString.Keys.Count > 0 Then
            GetQS = CStr(Request.QueryString.Item(Key).ToString)
            If GetQS Is Nothing Then GetQS = ""
        End If
    End Function

End Class
