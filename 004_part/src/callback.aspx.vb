''' <summary>
''' Builds a text report of the current request: server time, path and URL forms, posted form field
''' names, path info, physical paths, a size band, method, client address and host, and accepted
''' languages. Each value taken from the request goes through Server.HtmlEncode before it is placed
''' in lblData.
''' </summary>
Public Class callback
    Inherits System.Web.UI.Page

    Protected WithEvents lblData As Global.System.Web.UI.WebControls.Label
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

#Region "Methods"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim display As New Text.StringBuilder
            Dim query As String

            display.AppendLine(Server.HtmlEncode(DateTime.Now.ToString))
            display.AppendLine(Server.HtmlEncode(Request.CurrentExecutionFilePath))
            display.AppendLine(Server.HtmlEncode(Request.ApplicationPath))
            display.AppendLine(Server.HtmlEncode(Request.FilePath))
            display.AppendLine(Server.HtmlEncode(Request.Path))

            For Each query In Request.Form
                display.AppendLine("Form: " + Server.HtmlEncode(query))
            Next

            If Request.PathInfo = String.Empty Then
                display.AppendLine("The PathInfo property contains no information.")
            Else
                display.AppendLine(Server.HtmlEncode(Request.PathInfo))
            End If

            display.AppendLine(Server.HtmlEncode(Request.PhysicalApplicationPath))
            display.AppendLine(Server.HtmlEncode(Request.PhysicalPath))
            display.AppendLine(Server.HtmlEncode(Request.RawUrl))

            ' Compares the full request body size in bytes, so a 1001-byte post gets the first
            ' message and a 1000-byte post the second.
            If Request.TotalBytes > 1000 Then
                display.AppendLine("The request is 1KB or greater")
            Else
                display.AppendLine("The request is less than 1KB")
            End If

            display.AppendLine(Server.HtmlEncode(Request.RequestType))
            display.AppendLine(Server.HtmlEncode(Request.UserHostAddress))
            display.AppendLine(Server.HtmlEncode(Request.UserHostName))
            display.AppendLine(Server.HtmlEncode(Request.HttpMethod))
            ' UserLanguages is Nothing when the client sends no Accept-Language header; the
            ' fallback of 0 makes the upper bound -1, so the loop is skipped.
            For i As Integer = 0 To If(Request.UserLanguages?.Length, 0) - 1
                display.AppendLine("User Language " + i.ToString() + ": " + Server.HtmlEncode(Request.UserLanguages(i)))
            Next

            'Plain Old Text
            lblData.Text = display.ToString
        Catch
            ' Any failure discards the partly built report and shows only the error description.
            lblData.Text = Err.Description
        End Try
    End Sub
#End Region
End Class
