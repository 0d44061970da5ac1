Public Class getfolders
    Inherits System.Web.UI.Page

    Private Username As String
    Private Password As String

    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        ' @module_name:   Page_PreInit
        ' @parameters:    sender as Object
        '                 e as EventArgs
        ' @returns:       n/a
        ' @description:   Writes the folder list as XML

        On Error Resume Next

        Username = GetQS("username")
        Password = If(Request.QueryString.Item("password"), "")

        Response.ContentType = "text/xml"
        Response.Write(GetFoldersXML(Username, Password))
        Response.End()

    End Sub

#Region "Methods"

    Public Function GetFoldersXML(ByVal UserName As String, ByVal Password As String) As String
        ' @description:   Returns the folder list as XML

        Try

            If InitSettings(False) Then
                Dim User As clsUser = MetaGetUser(UserName, Password)
                If User Is Nothing Then
                    Return "Error:Access Denied"
                Else
                    Return MetaGetFoldersXML(User)
                End If

            Else
                Return "Error:Could not init"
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
