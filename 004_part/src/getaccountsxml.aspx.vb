' Serves an XML account list for the organization of a user who authenticates with a query-string
' name and password. The result is written straight to the response during PreInit, so the usual
' page lifecycle does not run. Failures are returned as plain "Error:" text rather than XML.
Imports Microsoft.VisualBasic

Public Class getaccountsxml
    Inherits System.Web.UI.Page
    Dim RequestUserName As String
    Dim Password As String

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        On Error Resume Next
        RequestUserName = GetQS("username")
        ' If() turns a missing password parameter into an empty string, and the raw value is kept
        ' so its characters reach MetaGetUser unchanged.
        Password = If(Request.QueryString.Item("password"), "")
        Response.ContentType = "text/xml"
        Response.Write(GetAccountsXML(RequestUserName, Password))
        ' Response.End stops the request here, so no page markup is appended after the XML.
        Response.End()
    End Sub

    Public Function GetAccountsXML(ByVal UserName As String, ByVal Password As String) As String
        Try
            If InitSettings(False) Then
                Dim ThisUser As clsUser = MetaGetUser(UserName, Password)
                If ThisUser Is Nothing Then Return "Error:Access Denied"
                Return MetaGetAccountsXML(ThisUser.OrganizationID, True)
            Else
                Return "Error:Could not init"
            End If
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        GetQS = ""
        If Request.QueryString.Keys.Count > 0 Then
            ' When the key is absent, ToString fails on Nothing and On Error Resume Next skips the
            ' assignment, so the empty string set above is returned.
            GetQS = CStr(Request.QueryString.Item(Key).ToString)
            If GetQS Is Nothing Then GetQS = ""
            ' Values are URL-decoded again and then HTML-encoded, so the password is read from the
            ' query string directly.
            If GetQS.Length > 0 Then
                GetQS = System.Web.HttpUtility.UrlDecode(GetQS)
                GetQS = System.Web.HttpUtility.HtmlEncode(GetQS)
            End If
        End If
    End Function

End Class
