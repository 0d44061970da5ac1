Imports System.Text

Public Class viewmessagecontent
    Inherits System.Web.UI.Page

#Region "Variables"
    ''' <summary>
    ''' SETPSLObject takes this from session state under the key "Message", so it must be stored
    ''' there before this page is requested.
    ''' </summary>
    Private Message As clsMessage

    ''' <summary>
    ''' Inline style attribute text, including the leading style= and its quotes, for a separator
    ''' div with a gradient filter; DIVReponse differs only in its #f8f8f8 background.
    ''' </summary>
    Private DIVStyle As String = "style=""margin-top:10px;font-size:11px;background-color:White;font-family:'Tahoma','sans-serif';line-height:16px;border-top:solid #B5C4DF 1.0pt;padding:3.0pt 0cm 0cm 0cm;" _
    & "filter:progid:DXImageTransform.Microsoft.Gradient(endColorstr='#FFFFFF', startColorstr='#FAFAFC', gradientType='0');"""
    Private DIVReponse As String = "style=""margin-top:10px;font-size:11px;background-color:#f8f8f8;font-family:'Tahoma','sans-serif';line-height:16px;border-top:solid #B5C4DF 1.0pt;padding:3.0pt 0cm 0cm 0cm;" _
    & "filter:progid:DXImageTransform.Microsoft.Gradient(endColorstr='#FFFFFF', startColorstr='#FAFAFC', gradientType='0');"""
    ''' <summary>
    ''' Set by HTMLBody when the HTML holds rewritten image links; it then decides whether the
    ''' jQuery script and the show-images button are added.
    ''' </summary>
    Private JQuery As Boolean = False
    Private NewSession As Boolean
#End Region

#Region "Properties"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Points Message at the session object or, when the session holds none, at a new empty
    ''' clsMessage and sets NewSession, so ShowContent always has an object to read. Returns False
    ''' only when an exception occurs, after writing its description.
    ''' </summary>
    Private Function SETPSLObject() As Boolean
        ' @module_name: SETPSLObject
        ' @parameters: n/a
        ' @returns:    n/a
        ' @description:   When we have the session object instantiated
        Try

            'set a pointer to the Session PSL object
            Message = CType(Session("Message"), clsMessage)
            If IsNothing(Message) Then

                Message = New clsMessage
                'must be a timeout so we create a new object
                NewSession = True

            End If
            Return True
        Catch
            Response.Write(Err.Description)
            Return False
        End Try

    End Function

    Protected Sub Page_PreLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreLoad
        ' @module_name:   Page_PreLoad
        ' @parameters:    sender as Object
        '                 e as EventArgs
        ' @returns:       n/a
        ' @description:   Shows the message content

        On Error Resume Next

        ' ShowContent runs only after this succeeds, because it reads Message.
        If SETPSLObject() = False Then
            Response.Write("Cannot read session object")
            Exit Sub
        End If

        ShowContent()

    End Sub

    Private Sub ShowContent()
        ' @module_name:   ShowContent
        ' @parameters:    n/a
        ' @returns:       n/a
        ' @description:   Writes the message body as HTML
        Try
            Dim sContents As String = ""

            ' Clear drops anything already buffered, and the past expiry plus the no-cache headers
            ' make the browser fetch the message again rather than show a cached copy.
            Response.Clear()
            Response.ContentType = "text/html"
            Response.Expires = 0
            Response.ExpiresAbsolute = DateTime.Now.AddDays(-1)
            Response.CacheControl = "no-cache"
            Response.AddHeader("Pragma", "no-cache")
            Response.AddHeader("cache-control", "private")
            ' A message with no HTML part is shown as encoded plain text inside this page's own
            ' header and footer. Otherwise the message's own HTML is sent after its remote images
            ' are rewritten.
            If String.IsNullOrEmpty(Message.ContentHTML) Then
                sContents = HTMLEncode(Message.ContentPlain)
                Response.Write(HTMLHeader() & sContents & HTMLFooter())
            Else
                ' Called for its rewriting of Message.ContentHTML; HTMLBody later detects the
                ' rewrite by searching for 404.gif?.
                HasExternalImages()
                ' The sandbox runs the message HTML as a unique origin while still allowing
                ' scripts, which the show-images button needs, and popups.
                Response.AddHeader("Content-Security-Policy", "sandbox allow-scripts allow-popups")
                Response.Write(HTMLBody(Message.ContentHTML))
            End If
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        Catch
            Response.Write("<html><body><p>ShowContent: " & Err.Description & "</p></body></html>")
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the body has a src attribute beginning with http in any of four spellings:
    ''' single or double quotes, with or without spaces around the equals sign. When one is found,
    ''' each img src in those forms is pointed at 404.gif, with the original address as its query.
    ''' For example, img src="http... becomes img src="404.gif?src=http..., and the spaced forms
    ''' lose their spaces.
    ''' </summary>
    Private Function HasExternalImages() As Boolean
        Dim ReturnValue As Boolean = False
        If Message.ContentHTML.IndexOf("src='http", StringComparison.CurrentCultureIgnoreCase) > 0 Then
            'HTML Text
            ReturnValue = True
        End If
        If Message.ContentHTML.IndexOf("src = 'http", StringComparison.CurrentCultureIgnoreCase) > 0 Then
            'HTML Text
            ReturnValue = True
        End If
        If Message.ContentHTML.IndexOf("src=""http", StringComparison.CurrentCultureIgnoreCase) > 0 Then
            'HTML Text
            ReturnValue = True
        End If
        If Message.ContentHTML.IndexOf("src = ""http", StringComparison.CurrentCultureIgnoreCase) > 0 Then
            'HTML Text
            ReturnValue = True
        End If
        If ReturnValue Then
            'Insert 404.gif?src= into the img source link
            Message.ContentHTML = Replace(Message.ContentHTML, "img src='http", "img src='404.gif?src=http", 1, -1, CompareMethod.Text)
            Message.ContentHTML = Replace(Message.ContentHTML, "img src = 'http", "img src='404.gif?src=http", 1, -1, CompareMethod.Text)
            Message.ContentHTML = Replace(Message.ContentHTML, "img src=""http", "img src=""404.gif?src=http", 1, -1, CompareMethod.Text)
            Message.ContentHTML = Replace(Message.ContentHTML, "img src = ""http", "img src=""404.gif?src=http", 1, -1, CompareMethod.Text)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Encodes the text, then puts "&lt;br&gt;" before each line feed so line breaks still show;
    ''' "a&lt;b" followed by a line feed and "c" becomes "a&amp;lt;b&lt;br&gt;", the line feed, and
    ''' "c".
    ''' </summary>
    Private Function HTMLEncode(ByVal Text As String) As String
        ' @module_name:   HTMLEncode
        ' @parameters: n/a
        ' @returns:    n/a
        ' @description:   Returns the element data with any HTML content removed
        On Error Resume Next
        HTMLEncode = Server.HtmlEncode(Text)
        HTMLEncode = Replace(HTMLEncode, vbLf, "<br>" & vbLf)
    End Function

    ''' <summary>
    ''' Puts the style block, plus the jQuery script when images were rewritten, just before the
    ''' closing head tag, then places the show-images button right after the body tag's closing
    ''' &gt;. For "&lt;html&gt;&lt;head&gt;&lt;/head&gt;&lt;body&gt;", "&lt;/head&gt;" is found at
    ''' 13, so characters 1–12 are kept, the styles are added, and the text from 13 onward is
    ''' appended.
    ''' </summary>
    Private Function HTMLBody(ByVal HTML As String) As String
        Try
            ' Binary comparison, so only the lower-case marker written by HasExternalImages sets
            ' the flag.
            If InStr(1, HTML, "404.gif?", CompareMethod.Binary) > 0 Then JQuery = True
            Dim Pos As Long = InStr(1, HTML, "</head>", CompareMethod.Text)
            If Pos > 0 Then
                HTML = Mid(HTML, 1, CInt(Pos - 1)) & HTMLStyle(False, JQuery) & Mid(HTML, CInt(Pos))
            End If
            If JQuery Then
                Pos = InStr(1, HTML, "<body", CompareMethod.Text)
                If Pos > 0 Then
                    ' The search for > starts at "<body", so any attributes on the body tag are
                    ' passed over and the button lands inside the body.
                    Pos = InStr(CInt(Pos), HTML, ">", CompareMethod.Text)
                    If Pos > 0 Then
                        HTML = Mid(HTML, 1, CInt(Pos)) & HTMLHideImages() & Mid(HTML, CInt(Pos + 1))
                    End If
                End If

            End If
            Return HTML
        Catch
            Return "HTMLBody: " & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' The JQuery parameter hides the field of the same name; ShowContent calls this without
    ''' arguments, so plain-text messages get no script or button.
    ''' </summary>
    Private Function HTMLHeader(Optional ByVal JQuery As Boolean = False) As String
        ' @module_name:   HTMLHeader
        ' @parameters: n/a
        ' @returns:    n/a
        ' @description:   Returns the HTMLHeader code
        Dim builder As New StringBuilder

        'Header
        builder.AppendLine("<html>")
        builder.AppendLine("<head>")

        'Styles
        builder.AppendLine(HTMLStyle(True, JQuery))

        builder.AppendLine("<body>")
        If JQuery Then builder.AppendLine(HTMLHideImages)
        HTMLHeader = builder.ToString

    End Function

    ''' <summary>
    ''' On click, the jQuery handler finds every img whose src contains 404.gif?src=, sets each src
    ''' to the URL-decoded text after the first "src=", and then removes the button.
    ''' </summary>
    Private Function HTMLHideImages() As String
        Dim s As String = "<div id='showexternalimages' class='showimages' onclick='$(""img[src*=404.gif?src=]"").attr(""src"", function(){return decodeURIComponent(this.src.split(""src="")[1])}); $(""#showexternalimages"").remove();'>Click to Show External Images</div>" & vbNewLine
        Return s

    End Function

    Private Function HTMLFooter() As String
        Dim s As String = "<br></body></html>"
        Return s
    End Function

    Private Function TestText() As String
        Dim s As String = "<p>To Sherlock Holmes she is always <i>the</i> woman. I have seldom heard him mention her under any other name. In his eyes she eclipses and predominates the whole of her sex. " _
        & "It was not that he felt any emotion akin to love for Irene Adler. All emotions, and that one particularly, were abhorrent to his cold, precise but admirably balanced mind. He was, I take it, the most " _
        & "perfect reasoning and observing machine that the world has seen, but as a lover he would have placed himself in a false position. He never spoke of the softer passions, save with a gibe and a sneer. " _
        & "They were admirable things for the observer&#8212;excellent for drawing the veil from men&#8217;s motives and actions. But for the trained reasoner to admit such intrusions into his own delicate and " _
        & "finely adjusted temperament was to introduce a distracting factor which might throw a doubt upon all his mental results. Grit in a sensitive instrument, or a crack in one of his own high-power lenses, " _
        & "would not be more disturbing than a strong emotion in a nature such as his. And yet there was but one woman to him, and that woman was the late Irene Adler, of dubious and questionable memory.</p>"
        Return s

    End Function

    ''' <summary>
    ''' PlainText adds a 9pt Courier New font for the encoded text view, while the HTML view passes
    ''' False so the message's own fonts apply. JQuery adds the .showimages class used by the button
    ''' and a script tag that loads jQuery from a hosted library.
    ''' </summary>
    Private Function HTMLStyle(Optional ByVal PlainText As Boolean = True, Optional ByVal JQuery As Boolean = False) As String
        ' @module_name:   HTMLStyle
        ' @parameters: n/a
        ' @returns:    n/a
        ' @description:   Returns the html style code
        Dim builder As New StringBuilder
        builder.AppendLine("<style type='text/css'>")
        builder.AppendLine("html,body,td {")
        builder.AppendLine("padding:0;margin:10;")
        If PlainText Then
            builder.AppendLine("font-family:Courier New;")
            builder.AppendLine("font-size:9pt;")
        End If
        builder.AppendLine("scrollbar-base-color:#f8f8f8;")
        builder.AppendLine("scrollbar-3dlight-color:#fafafa;")
        builder.AppendLine("scrollbar-highlight-color:#cecfce;")
        builder.AppendLine("scrollbar-shadow-color:#cecfce;")
        builder.AppendLine("scrollbar-darkshadow-color:#fafafa;")
        builder.AppendLine("scrollbar-track-color:#fffbff;}")
        If JQuery Then
            builder.AppendLine(".showimages {")
            builder.AppendLine("font-family: Tahoma, sans-serif;")
            builder.AppendLine("font-size: 11px;")
            builder.AppendLine("background-color: #FFFFC5;")
            builder.AppendLine("border: 1px solid #DCDC41;")
            builder.AppendLine("padding: 5px;")
            builder.AppendLine("margin-bottom:5px;")
            builder.AppendLine("color: #0066CA;")
            builder.AppendLine("cursor:pointer;}")
        End If
        builder.AppendLine("</style>")
        If JQuery Then
            builder.AppendLine("<script src=""http://ajax.googleapis.com/ajax/libs/jquery/1.4.2/jquery.min.js"" type=""text/javascript""></script>")
        End If
        HTMLStyle = builder.ToString

    End Function
#End Region


End Class
