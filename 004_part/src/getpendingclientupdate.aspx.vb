Partial Public Class getpendingclientupdate
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ' Website params
    Private UserName As String = ""
    Private Password As String = ""
    Private ComputerName As String = ""

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreInit
        On Error Resume Next

        ' The nodename query key supplies the computer name; a missing key gives "", which matches
        ' only rows addressed to every computer.
        UserName = GetQS("username")
        Password = GetQS("password")
        ComputerName = GetQS("nodename")

        ' The content type is text/xml even when the body is one of the plain "Error:" or "No
        ' Records" strings, so clients must check for those prefixes before parsing.
        Response.ContentType = "text/xml"
        Response.Write(GetPendingClientDatabaseUpdate(UserName, Password, ComputerName))
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the XML column of the oldest unclaimed update, "No Records", or a message prefixed
    ''' "Error:", after checking the user's credentials.
    ''' </summary>
    Private Function GetPendingClientDatabaseUpdate(ByVal MyUserName As String, ByVal MyPassword As String, ByVal MyComputerName As String) As String
        Try
            If Not SharedGlobals.InitSettings(False) Then Return "Error:Could not init"

            If MyUserName.Length = 0 Then
                Return "Error:You must specify your username"
            End If

            Dim ThisUser As clsUser = SharedGlobals.MetaGetUser(MyUserName, MyPassword)
            If ThisUser Is Nothing Then
                Return "Error:Access Denied"
            End If

            Dim Ssql As String
            Dim SafeComputerName As String = ""
            ' Doubling single quotes lets the name sit inside the quoted SQL literal, so O'Hara
            ' becomes O''Hara.
            If MyComputerName IsNot Nothing Then SafeComputerName = MyComputerName.Replace("'", "''")

            ' Both branches pick the lowest RecordNo with Status 0 in the user's organization,
            ' addressed either to this computer or to '' for all computers. When DBServerType is
            ' 99 the query ends in LIMIT 1; otherwise it uses TOP 1.
            If SharedGlobals.DBServerType = 99 Then
                Ssql = "SELECT * FROM " & _
                       "PendingClientUpdates " & _
                       "WHERE (OrganizationID='" & ThisUser.OrganizationID & "') " & _
                       "AND (Status=0) " & _
                       "AND (ForComputerName IN ('" & SafeComputerName & "',''))" & _
                       " ORDER BY RecordNo LIMIT 1"
            Else
                Ssql = "SELECT TOP 1 * FROM " & _
                       "PendingClientUpdates " & _
                       "WHERE (OrganizationID='" & ThisUser.OrganizationID & "') " & _
                       "AND (Status=0) " & _
                       "AND (ForComputerName IN ('" & SafeComputerName & "','')) " & _
                       "ORDER BY RecordNo"
            End If


            Dim ThisRow As System.Data.DataRow = SharedGlobals.GetMessageStoreDataRow(Ssql)
            If ThisRow Is Nothing Then Return "No Records"

            ' Setting Status to 1 claims the record, so the next call returns the next one. A
            ' RecordNo of 0 or less is never claimed and gives "No Records".
            Dim RecordNo As Integer = CInt(ThisRow("RecordNo"))
            If RecordNo > 0 Then
                SharedGlobals.ExecuteMessageStoreSQL("UPDATE PendingClientUpdates SET Status=1,DateClientRequested='" & _
                                                     Format(Now(), "yyyy-MM-dd HH:mm:ss") & "'" & _
                                                     " WHERE RecordNo=" & RecordNo.ToString)
                Return CStr(ThisRow("XML"))
            End If

            Return "No Records"
        Catch ex As Exception
            Return "Error:" & Err.Description
        End Try
    End Function


    ''' <summary>
    ''' Returns "" when the query string is empty or the key is absent. A missing key makes ToString
    ''' fail, and On Error Resume Next then leaves Answer at "".
    ''' </summary>
    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        Dim Answer As String = ""
        If Request.QueryString.Keys.Count > 0 Then
            Answer = Request.QueryString(Key).ToString
            If Answer Is Nothing Then Answer = ""
        End If
        Return Answer
    End Function

End Class
