''' <summary>
''' A stored message's view: header block and attachment links, its content frame, its attachment download.
''' </summary>
Public Class ViewMessageTests
    ''' <summary>
    ''' A fixed GUID lets the pages address the message as the organisation ID followed directly by
    ''' this GUID, with no separator.
    ''' </summary>
    Private Const Guid1 As String = "6f1c2a7e-0000-4000-8000-000000000001"

    Public Sub New()
        Reset()
    End Sub

    Private Shared Function StoreWithAttachment() As Long
        ' A multipart message with two parts. The plain-text part contains angle brackets that the
        ' page must escape, and the second part is one base64 CSV attachment. Its Email2DB headers
        ' name account A1 and trigger T1.
        Return AddStored("Order 9",
            "From: Bob Smith <bob@example.com>" & vbCrLf & "To: Orders <orders@acme.example>" & vbCrLf & "Cc: carol@example.com" & vbCrLf & "Subject: Order 9" & vbCrLf &
            "Email2DB-AccountID: A1" & vbCrLf & "Email2DB-TriggerID: T1" & vbCrLf & "Email2DB-UID: 9@example.com" & vbCrLf & "X-Priority: 1" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
            "Content-Type: multipart/mixed; boundary=""b1""" & vbCrLf & vbCrLf &
            "--b1" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Nine <pieces> please" & vbCrLf & "--b1" & vbCrLf & "Content-Type: text/csv; name=""order.csv""" & vbCrLf &
            "Content-Disposition: attachment; filename=""order.csv""" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "YSxiLGMK" & vbCrLf & "--b1--" & vbCrLf, MessageGuid:=Guid1)
    End Function

    <Fact>
    Public Sub ViewMessageShowsTheHeaderBlockAndAttachments()
        StoreWithAttachment()
        Dim B As New Browser()
        ' The same Browser opens the content frame later, so the session from this page carries
        ' over.
        Dim Page As String = B.Open("/viewmessage.aspx?id=" & Org & Guid1)
        Assert.Contains("<span id=""lblSubject"">Order 9</span>", Page)
        Assert.Contains("Bob Smith &lt;bob@example.com&gt;", Page)
        Assert.Contains(">Orders</a>", Page)
        Assert.Contains(">carol@example.com</a>", Page)
        ' The account name, the trigger name and the stored match and success flags appear
        ' together on one line.
        Assert.Contains("Orders - New order (Matched) (Success)", Page)
        Assert.Contains("viewmessageattachment.aspx?id=" & Org & Guid1 & "&amp;n=0", Page)
        Assert.Contains("order.csv (", Page)
        Assert.Contains("<td class=""headername"">Content-Type:</td>", Page)
        ' The content frame is addressed by the GUID alone, without the organisation prefix.
        Assert.Contains("src=""viewmessagecontent.aspx?&amp;id=" & Guid1 & """", Page)
        Assert.Contains("Nine &lt;pieces&gt; please", B.Open("/viewmessagecontent.aspx?&id=" & Guid1))
    End Sub

    <Fact>
    Public Sub ViewMessageAndAttachmentByRecordNumberAndWrongOrganisation()
        Dim Rec As Long = StoreWithAttachment()
        ' Adds a MessageLog row tied to the message through RecordNoMessage; the page lists its
        ' Line text HTML-escaped.
        Exec("MessageStore", LogInsert & " VALUES (@p0,'',@p1,'A1','T1','Mail',0,'','2026-12-01 10:01:00',0,'Trigger matched <Order 9>')", Rec, Org)
        Dim Page As String = Fetch($"viewmessage.aspx?orgid={Org}&recordno={Rec}")
        Assert.Contains("<td class=""headervalue"">Trigger matched &lt;Order 9&gt;</td>", Page)
        Assert.Contains("<span id=""lblSubject"">Order 9</span>", Page)
        ' When the message is addressed by record number, attachment links carry the organisation
        ' ID and recordno instead of the GUID.
        Assert.Contains($"viewmessageattachment.aspx?id={Org}&amp;n=0&amp;recordno={Rec}", Page)
        Assert.Equal("a,b,c" & vbLf, Fetch($"viewmessageattachment.aspx?id={Org}&n=0&recordno={Rec}"))
        ' An orgid that does not own the record gets an error page that shows none of the message.
        Dim Wrong As String = Fetch($"viewmessage.aspx?orgid=OTHERORG01&recordno={Rec}")
        Assert.Contains("Invalid Organization", Wrong)
        Assert.DoesNotContain("Order 9", Wrong)
    End Sub

    <Fact>
    Public Sub ViewMessageContentShowsAnHtmlBodyWithItsStyle()
        AddStored("Html", "From: bob@example.com" & vbCrLf & "Subject: Html" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf &
            "<html><head><title>t</title></head><body><b>Bold order</b><img src=""http://img.example/logo.png""></body></html>" & vbCrLf, MessageGuid:=Guid1)
        Dim B As New Browser()
        B.Open("/viewmessage.aspx?id=" & Org & Guid1)
        Dim Content As String = B.Open("/viewmessagecontent.aspx?&id=" & Guid1)
        Assert.Contains("<b>Bold order</b>", Content)
        Assert.Contains("<style type='text/css'>", Content)
        ' External image sources are rewritten to point at 404.gif, with the original URL as a
        ' query value, and a link offers to show them.
        Assert.Contains("<img src=""404.gif?src=http://img.example/logo.png"">", Content)
        Assert.Contains("Click to Show External Images", Content)
        ' A new Browser that never opened the view page gets no body, so the content frame needs
        ' the session set by viewmessage.aspx.
        Assert.DoesNotContain("Bold order", New Browser().Open("/viewmessagecontent.aspx?&id=" & Guid1))
    End Sub

    <Fact>
    Public Sub AttachmentIsDownloaded()
        StoreWithAttachment()
        Using C = Client()
            Dim R = C.GetAsync("viewmessageattachment.aspx?id=" & Org & Guid1 & "&n=0").Result
            Assert.Equal("a,b,c" & vbLf, R.Content.ReadAsStringAsync().Result)
            ' n=0 picks the first attachment, and the download keeps its file name in
            ' Content-Disposition.
            Assert.Equal("attachment; filename=""order.csv""", R.Content.Headers.ContentDisposition.ToString())
        End Using
        ' A GUID that no stored message has yields the no-attachment text with a success status,
        ' since Fetch would throw otherwise.
        Assert.Contains("No attachment in mime", Fetch("viewmessageattachment.aspx?id=" & Org & "00000000-0000-0000-0000-000000000000&n=0"))
    End Sub
End Class
