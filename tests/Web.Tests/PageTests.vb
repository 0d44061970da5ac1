''' <summary>
''' The pages a client program reads (text or XML answers) and the upload and callback pages.
''' </summary>
Public Class PageTests
    ''' <summary>
    ''' Runs before each fact, since xUnit makes a new instance per test.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' A correct login returns XML naming account A1 and trigger T1. A wrong password gets the
    ''' plain text Error:Access Denied instead of XML.
    ''' </summary>
    <Fact>
    Public Sub GetAccountsXmlPage()
        Dim Xml As String = Fetch("getaccountsxml.aspx?username=alice&password=secret")
        Assert.Contains("<AccountID>A1</AccountID>", Xml)
        Assert.Contains("<TriggerID>T1</TriggerID>", Xml)
        Assert.Equal("Error:Access Denied", Fetch("getaccountsxml.aspx?username=alice&password=wrong"))
    End Sub

    ''' <summary>
    ''' Folders come back with their names and parents, a child of F1 among them. An unknown user
    ''' name is refused in the same way as a wrong password.
    ''' </summary>
    <Fact>
    Public Sub GetFoldersPage()
        Dim Xml As String = Fetch("getfolders.aspx?username=alice&password=secret")
        Assert.Contains("<Name>Inbox</Name>", Xml)
        Assert.Contains("<Parent>F1</Parent>", Xml)
        Assert.Equal("Error:Access Denied", Fetch("getfolders.aspx?username=mallory&password=secret"))
    End Sub

    ''' <summary>
    ''' The answer carries a Licence element, the user's organisation ID and name, and its accounts.
    ''' An empty password is refused.
    ''' </summary>
    <Fact>
    Public Sub DropBoxLoginGivesLicenceAndAccounts()
        Dim Xml As String = Fetch("dropboxlogin.aspx?username=alice&password=secret")
        Assert.Contains("<Licence>", Xml)
        Assert.Contains("<OrganizationID>" & Org & "</OrganizationID>", Xml)
        Assert.Contains("<OrganizationName>Acme</OrganizationName>", Xml)
        Assert.Contains("<AccountID>A1</AccountID>", Xml)
        Assert.Equal("Error:Access Denied", Fetch("dropboxlogin.aspx?username=alice&password="))
    End Sub

    ''' <summary>
    ''' The update targets PC1 only, so PC2 gets No Records. Handing it to PC1 moves Status from 0
    ''' to 1 and fills DateClientRequested. A second request from PC1 then gets No Records, and a
    ''' request without a user name gets its own error.
    ''' </summary>
    <Fact>
    Public Sub PendingClientUpdateIsHandedOutOnce()
        Exec("MessageStore", "INSERT INTO PendingClientUpdates(OrganizationID,Status,ForComputerName,XML) VALUES (@p0,0,'PC1','<Update>1</Update>')", Org)
        Assert.Equal("No Records", Fetch("getpendingclientupdate.aspx?username=alice&password=secret&nodename=PC2"))
        Assert.Equal("<Update>1</Update>", Fetch("getpendingclientupdate.aspx?username=alice&password=secret&nodename=PC1"))
        Assert.Equal(1L, CLng(Scalar("MessageStore", "SELECT Status FROM PendingClientUpdates")))
        Assert.NotNull(Scalar("MessageStore", "SELECT DateClientRequested FROM PendingClientUpdates"))
        Assert.Equal("No Records", Fetch("getpendingclientupdate.aspx?username=alice&password=secret&nodename=PC1"))
        Assert.Equal("Error:You must specify your username", Fetch("getpendingclientupdate.aspx?nodename=PC1"))
    End Sub

    ''' <summary>
    ''' The stored MIME comes back with Email2DB- headers added. TriggerMatch and TriggerSuccess
    ''' appear as Y or N (Succeeded:=False gives N), ViewID holds the organisation, and the log row
    ''' is attached as Email2DBProcessLog.log. Rec + 1 is not stored here, so it gets the
    ''' missing-message error.
    ''' </summary>
    <Fact>
    Public Sub GetMessageGivesTheMimeWithProcessingHeadersAndLog()
        Dim Rec As Long = AddStored("Order 7", Mime("Order 7", "Seven pieces"), Succeeded:=False)
        ' LogInsert supplies the column list. @p0 ties this log row to the stored message and @p1
        ' ties it to the user's organisation.
        Exec("MessageStore", LogInsert & " VALUES (@p0,'',@p1,'A1','T1','Mail',0,'','2026-12-01 10:01:00',0,'Trigger matched')", Rec, Org)
        Dim Text As String = Fetch("getmessage.aspx?username=alice&password=secret&recordno=" & Rec)
        Assert.Contains("Subject: Order 7", Text)
        Assert.Contains("Email2DB-ProcessedDate: 2026-12-01 10:01:00", Text)
        Assert.Contains("Email2DB-TriggerMatch: Y", Text)
        Assert.Contains("Email2DB-TriggerSuccess: N", Text)
        Assert.Contains("Email2DB-ViewID: " & Org, Text)
        Assert.Contains("Email2DBProcessLog.log", Text)
        Assert.Equal("Error:Message does not exist", Fetch("getmessage.aspx?username=alice&password=secret&recordno=" & (Rec + 1)))
        Assert.Equal("Error:Access Denied", Fetch("getmessage.aspx?username=alice&password=wrong&recordno=" & Rec))
        Assert.Equal("Error:No record number", Fetch("getmessage.aspx?username=alice&password=secret"))
    End Sub

    <Fact>
    Public Sub GetMessagePreviewListsAndDropsAttachments()
        Dim Text As String = "From: bob@example.com" & vbCrLf & "To: orders@acme.example" & vbCrLf & "Subject: With file" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
            "Content-Type: multipart/mixed; boundary=""b1""" & vbCrLf & vbCrLf & "--b1" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "See file" & vbCrLf & "--b1" & vbCrLf &
            "Content-Type: text/plain; name=""order.txt""" & vbCrLf & "Content-Disposition: attachment; filename=""order.txt""" & vbCrLf & vbCrLf & "line one" & vbCrLf & "--b1--" & vbCrLf
        Dim Rec As Long = AddStored("With file", Text)
        ' preview=y lists each attachment by name followed by " (", leaves out its content and
        ' keeps the text part.
        Dim Preview As String = Fetch("getmessage.aspx?username=alice&password=secret&preview=y&recordno=" & Rec)
        Assert.Contains("Email2DB-Attachments: order.txt (", Preview)
        Assert.DoesNotContain("line one", Preview)
        Assert.Contains("See file", Preview)
    End Sub

    <Fact>
    Public Sub GetMessageWithItsBodyInAzureNeedsTheAzureLicence()
        ' The headers place the body in blob storage. With no Blob licence key, the page answers
        ' with this exact error instead of the message.
        Dim Rec As Long = AddStored("In blob", "Subject: In blob" & vbCrLf & "Email2DBBlobName: m1.eml" & vbCrLf &
            "Email2DBBlobURL: http://127.0.0.1:10000/devstoreaccount1/messages/m1.eml" & vbCrLf & vbCrLf & "x" & vbCrLf)
        Assert.Equal("Error:No licence key is installed for Blob. GetMessageBlob", Fetch("getmessage.aspx?username=alice&password=secret&recordno=" & Rec))
    End Sub

    <Fact>
    Public Sub GetLogsByDayAndAfterARecord()
        ' Two rows belong to the user's organisation, one of them the edge row EDGE1 with flags
        ' set to 1, and a third belongs to organisation '1'. Only the first two are expected back.
        Exec("MessageStore", LogInsert & " VALUES (5,'',@p0,'A1','T1','Mail',0,'','2026-12-01 10:01:00',0,'main line')", Org)
        Exec("MessageStore", LogInsert & " VALUES (5,'',@p0,'A1','T1','Mail',1,'EDGE1','2026-12-01 10:02:00',1,'edge line')", Org)
        Exec("MessageStore", LogInsert & " VALUES (6,'','1','A9','','Mail',0,'','2026-12-01 10:03:00',0,'other org')")
        ' The table assigns RecordNo, so the expected lines are built from the smallest one.
        Dim First As Long = CLng(Scalar("MessageStore", "SELECT min(RecordNo) FROM MessageLog"))
        Dim Day As String = Fetch("getlogs.aspx?username=alice&password=secret&fordate=2026-12-01")
        ' The answer has one comma-separated line per log row, each ending in a line feed, with
        ' the flag written as False or True. If First is 10, the answer is
        ' "10,5,A1,T1,Mail,0,,…,False,main line" followed by "11,5,…,True,edge line".
        Assert.Equal(First & ",5,A1,T1,Mail,0,,2026-12-01 10:01:00,False,main line" & vbLf & (First + 1) & ",5,A1,T1,Mail,1,EDGE1,2026-12-01 10:02:00,True,edge line" & vbLf, Day)
        ' A day with no rows gives an empty answer, not an error.
        Assert.Equal("", Fetch("getlogs.aspx?username=alice&password=secret&fordate=2026-12-02"))
        ' recordno returns the rows after the given one, so asking after First starts at First +
        ' 1.
        Assert.StartsWith((First + 1) & ",5,", Fetch("getlogs.aspx?username=alice&password=secret&recordno=" & First))
        Assert.Equal("Error:Invalid date", Fetch("getlogs.aspx?username=alice&password=secret&fordate=notadate"))
        Assert.Equal("Error:Access Denied", Fetch("getlogs.aspx?username=alice&password=x"))
    End Sub

    <Fact>
    Public Sub LyncMessageIsTakenFromTheOutBoxOnce()
        ' Both rows have Status 250 but differ in ScheduledDate and Mime, and only the one already
        ' due is handed out. The first fetch returns its MIME and removes it, leaving one row, so
        ' the second fetch gets No Messages.
        Exec("MessageStore", "INSERT INTO OutBox(AccountID,Status,ScheduledDate,Mime) VALUES (@p0,250,'2026-01-01 00:00:00','Subject: To Lync')", Org)
        Exec("MessageStore", "INSERT INTO OutBox(AccountID,Status,ScheduledDate,Mime) VALUES (@p0,250,'2999-01-01 00:00:00','Subject: Later')", Org)
        Assert.Equal("Subject: To Lync", Fetch("getlyncmessage.aspx?username=alice&password=secret"))
        Assert.Equal("No Messages", Fetch("getlyncmessage.aspx?username=alice&password=secret"))
        Assert.Equal(1L, CLng(Scalar("MessageStore", "SELECT count(*) FROM OutBox")))
        Assert.Equal("Error:Access Denied", Fetch("getlyncmessage.aspx?username=alice&password=wrong"))
    End Sub

    <Fact>
    Public Sub UploadSavesUnderTheOrganisationsFolder()
        ' Creates the target folder under Data first. The lambda posts a three-byte file (ABC) in
        ' the form field named file and returns the page text.
        Directory.CreateDirectory(Path.Combine(Data, "Acme", "in"))
        Dim Upload = Function(Query As String, FileName As String)
                         Using C = Client()
                             Dim Form As New MultipartFormDataContent()
                             Form.Add(New ByteArrayContent(New Byte() {65, 66, 67}), "file", FileName)
                             Return C.PostAsync("upload.aspx?" & Query, Form).Result.Content.ReadAsStringAsync().Result
                         End Using
                     End Function
        ' The reply joins folder and file name with no separator, so in and order.csv show as
        ' inorder.csv.
        Assert.Contains("<li>inorder.csv: 3 bytes</li>", Upload("username=alice&password=secret&folder=in", "order.csv"))
        Assert.Equal("ABC", File.ReadAllText(Path.Combine(Data, "Acme", "in", "order.csv")))
        Assert.Contains("Error: Access Denied", Upload("username=alice&password=wrong&folder=in", "x.csv"))
        Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('U2','bob',@p0,@p1)", Org, UserXml("U2", "bob", "R&D+<1>", Org, False))
        ' Uri.EscapeDataString encodes the &, +, < and > in the password, so the page receives it
        ' whole.
        Assert.Contains("<li>inplan.csv: 3 bytes</li>", Upload("username=bob&password=" & Uri.EscapeDataString("R&D+<1>") & "&folder=in", "plan.csv"))
        ' A file name climbing out with ../ is refused, and no file appears one level above Data.
        Assert.Contains("Error: Invalid file path", Upload("username=alice&password=secret", "../../escape.csv"))
        Assert.False(File.Exists(Path.Combine(Data, "..", "escape.csv")))
    End Sub

    <Fact>
    Public Sub CallbackEchoesTheRequest()
        ' The page echoes the Accept-Language header as User Language 0, along with the form field
        ' names, the path and query, and the POST method.
        Using C = Client()
            C.DefaultRequestHeaders.Add("Accept-Language", "de-DE")
            Dim Form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("answer", "42")})
            Dim Page As String = C.PostAsync("callback.aspx?x=1", Form).Result.Content.ReadAsStringAsync().Result
            Assert.Contains("Form: answer", Page)
            Assert.Contains("/callback.aspx?x=1", Page)
            Assert.Contains("User Language 0: de-DE", Page)
            Assert.Contains("POST", Page)
        End Using
        ' A plain fetch gets the under-1KB note and no language line.
        Dim Plain As String = Fetch("callback.aspx")
        Assert.Contains("The request is less than 1KB", Plain)
        Assert.DoesNotContain("User Language", Plain)
    End Sub
End Class
