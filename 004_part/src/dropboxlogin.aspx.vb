''' <summary>
''' Returns a user's settings as XML to a caller that passes credentials in the query string.
''' Page_PreInit reads them, calls GetSettings, and picks text/plain or text/xml by whether the
''' result starts with "Error:". GetSettings checks configuration and credentials, then builds an
''' Email2DB document holding a Licence section followed by the organization's accounts XML. Each of
''' its failure paths returns text starting "Error:", which is what that content-type choice relies
''' on.
''' </summary>
Public Class dropboxlogin
    Inherits System.Web.UI.Page

    Private UserName As String = ""
    Private Password As String = ""

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        ' @module_name:   Page_PreInit
        ' @parameters:    sender as Object
        '                 e as EventArgs
        ' @returns:       n/a
        ' @description:   Writes the user's settings as XML

        On Error Resume Next

        Dim XML As String = ""

        UserName = GetQS("username")
        ' The password bypasses GetQS and is not HTML-encoded, so "a&b" reaches MetaGetUser as
        ' typed, whereas a username of "a&b" becomes "a&amp;b".
        Password = If(Request.QueryString.Item("password"), "")

        XML = GetSettings(UserName, Password)
        ' Mid(XML, 1, 6) takes exactly the six characters of "Error:".
        If Mid(XML, 1, 6) = "Error:" Then
            Response.ContentType = "text/plain"
        Else
            Response.ContentType = "text/xml"
        End If
        Response.Write(XML)
        ' Response.End ends the request, so none of the page's own markup follows the written
        ' text.
        Response.End()

    End Sub
#Region "Methods"
    Private Function GetSettings(ByVal UserName As String, ByVal Password As String) As String

        ' @function_name: GetSettings
        ' @parameters:    UserName as String
        '                 Password as String
        ' @returns:       String
        ' @description:   Returns the user's profile

        Try
            If InitSettings(False) Then
                Dim User As clsUser = MetaGetUser(UserName, Password)
                If User Is Nothing Then
                    Return "Error:Access Denied"
                Else
                    Dim XML As New clsXML
                    XML.XMLSectionStart("Email2DB")

                    XML.XMLSectionStart("Licence")
                    XML.Append(RegisteredUser, "RegisteredUser")
                    XML.Append(RegisteredSerial, "RegisteredSerial")
                    XML.Append(User.OrganizationID, "OrganizationID")
                    XML.Append(User.OrganizationName, "OrganizationName")
                    XML.Append(User.Email, "Email")
                    XML.XMLSectionEnd("Licence")

                    ' This is appended after Licence closes, so the accounts XML sits beside it
                    ' inside the Email2DB root.
                    XML.AppendXML(MetaGetAccountsXML(User.OrganizationID, True), "")

                    XML.XMLSectionEnd("Email2DB")
                    Return XML.GetXML()
                End If
            Else
                Return "Error:Not Configured"
            End If

        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    Private Function GetQS(ByVal Key As String) As String
        ' @function_name: GetQS
        ' @parameters:    Key as String
        ' @returns:       String
        ' @description:   returns a value from the querystring
        On Error Resume Next

        Dim Value As String = ""

        ' With an empty query string, "" is returned without reading the collection.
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
