''' <summary>
''' The web service's methods (Email2DBws.asmx) through the HttpPost forms.
''' </summary>
Public Class WebServiceTests
    Public Sub New()
        Reset()
    End Sub

    ' On the shipped settings (no serial number) the service takes the key the client computes, and no other.
    <Fact>
    Public Sub HealthTestTakesTheClientsSerialHashOnly()
        ' Only the hash Core computes from its shipped settings passes. Any other key is refused
        ' with the exact text asserted below.
        Assert.Equal("OK", CallMethod("Test", "Authentication", ClientSerialHash()))
        Assert.Equal("Error:Access Denied", CallMethod("Test", "Authentication", "not-the-serial"))
    End Sub

    <Fact>
    Public Sub EdgeIntakeAndLogTakeTheClientsSerialHashOnly()
        ' Edge input is a MIME message preceded by Email2DB headers that name the account and the
        ' trigger.
        Dim Edge As String = "Email2DB-AccountID: A1" & vbCrLf & "Email2DB-TriggerID: T1" & vbCrLf & Mime("From edge")
        ' Calls AddToLog with a fixed set of form fields; only the key varies between calls.
        Dim Log = Function(Key As String) CallMethod("AddToLog", "Authentication", Key, "MessageText", "line", "MessageRecordNo", "1",
            "MessageUID", "u", "OrganizationID", Org, "AccountID", "A1", "TriggerID", "T1", "Source", "Mail", "NodeName", "n", "NodeType", "Edge")
        ' Refusals from these two methods spell "denied" in lower case, unlike the Test method,
        ' and the assertions compare the exact text.
        Assert.Equal("Error:Access denied", CallMethod("AddMessageFromEdge", "Authentication", "x", "MimeText", Edge))
        Assert.Equal("Error:Access denied", Log("x"))
        ' A refused key leaves both the edge queue and the message log untouched.
        Assert.Equal(0L, CLng(Scalar("EdgeQueue", "SELECT count(*) FROM EdgeQueue")))
        Assert.Equal(0L, CLng(Scalar("MessageStore", "SELECT count(*) FROM MessageLog")))

        Assert.Equal("OK", CallMethod("AddMessageFromEdge", "Authentication", ClientSerialHash(), "MimeText", Edge))
        ' An accepted edge message is queued for A1 with Source Client and Processed 0.
        Assert.Equal("A1|Client|0", CStr(Scalar("EdgeQueue", "SELECT AccountID||'|'||Source||'|'||Processed FROM EdgeQueue")))
        Assert.Contains("Subject: From edge", CStr(Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue")))
        Assert.Equal("OK", Log(ClientSerialHash()))
        ' NodeType sent as the text Edge is stored as 1, and MessageText ends up in Line.
        Assert.Equal("1|n|line", CStr(Scalar("MessageStore", "SELECT NodeType||'|'||NodeName||'|'||Line FROM MessageLog")))
    End Sub

    <Fact>
    Public Sub AddMessageQueuesTheMessageForItsAccount()
        ' With an empty TriggerID the message is queued with Processed 99, and an
        ' Email2DB-AccountID header is added to the stored MIME.
        Assert.Equal("OK", CallMethod("AddMessage", "UserName", "alice", "Password", "secret", "AccountID", "A1", "TriggerID", "", "MimeText", Mime("Order 1")))
        Assert.Equal("A1|WebService|99", CStr(Scalar("EdgeQueue", "SELECT AccountID||'|'||Source||'|'||Processed FROM EdgeQueue")))
        Dim Queued As String = CStr(Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue"))
        Assert.Contains("Subject: Order 1", Queued)
        Assert.Contains("Email2DB-AccountID: A1", Queued)
        ' The pattern finds any LF not preceded by CR, so a match would mean the line ends were
        ' changed.
        Assert.DoesNotMatch("[^\r]\n", Queued) ' stored with CRLF line ends, as sent
    End Sub

    <Fact>
    Public Sub AddMessageTakesPlainTextAsTheBodyWithTheAccountsDropBoxSubject()
        ' The password is accepted in its hashed form as well as in plain text. Text with no
        ' headers is wrapped into a message using A1's drop box subject and address.
        Assert.Equal("OK", CallMethod("AddMessage", "UserName", "alice", "Password", Hash("secret"), "AccountID", "A1", "TriggerID", "T1", "MimeText", "just text"))
        ' Naming trigger T1 queues the message with Processed 0, instead of the 99 seen without a
        ' trigger.
        Assert.Equal(0L, CLng(Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue")))
        Dim Queued As String = CStr(Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue"))
        Assert.Contains("Subject: Dropped in", Queued)
        Assert.Contains("orders@acme.example", Queued)
        Assert.Contains("Email2DB-TriggerID: T1", Queued)
    End Sub

    ' A drop box address that is no parsable address (a hint text) is kept as given, not refused.
    <Fact>
    Public Sub AddMessageKeepsADropBoxAddressThatIsNoAddress()
        ' Replaces A1's drop box address in the stored account XML with text that is not an
        ' address.
        Exec("MetaData", "UPDATE Accounts SET XML=replace(XML,'orders@acme.example','Enter the drop box address') WHERE AccountID='A1'")
        Assert.Equal("OK", CallMethod("AddMessage", "UserName", "alice", "Password", "secret", "AccountID", "A1", "TriggerID", "", "MimeText", "just text"))
        Assert.Contains("To: Enter the drop box address", CStr(Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue")))
    End Sub

    <Fact>
    Public Sub AddMessageRefusesWrongInput()
        ' Each call below breaks one input and keeps the rest valid, so each refusal text belongs
        ' to a single check.
        Dim Add = Function(User As String, Pw As String, Account As String, Text As String) CallMethod("AddMessage", "UserName", User, "Password", Pw,
            "AccountID", Account, "TriggerID", "", "MimeText", Text)
        Assert.Equal("Error:Access Denied", Add("alice", "wrong", "A1", "x"))
        Assert.Equal("Error:Account does not exist", Add("alice", "secret", "ZZ", "x"))
        Assert.Equal("Error:Client not enabled for this Account", Add("alice", "secret", "A2", "x"))
        ' admin signs in fine but belongs to the Default organisation, not to A1's.
        Assert.Equal("Error:Account not assigned to user", Add("admin", "admin", "A1", "x"))
        Assert.Equal("Error:No Message Text", Add("alice", "secret", "A1", ""))
        ' None of the refused calls queued anything.
        Assert.Equal(0L, CLng(Scalar("EdgeQueue", "SELECT count(*) FROM EdgeQueue")))
    End Sub

    <Fact>
    Public Sub AddMessageAndHeadersJoinsTheHeadersToTheText()
        ' The Headers text is joined in front of the body text to form the queued message.
        Assert.Equal("OK", CallMethod("AddMessageAndHeaders", "UserName", "alice", "Password", "secret", "AccountID", "A1", "TriggerID", "",
            "MimeText", "Body text", "Headers", "Subject: With headers" & vbCrLf & "Email2DB-TriggerID: T1"))
        ' Processed 0 shows that the trigger named in the headers was taken, even though the
        ' TriggerID field was empty.
        Assert.Equal(0L, CLng(Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue")))
        Dim Queued As String = CStr(Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue"))
        Assert.Contains("Subject: With headers", Queued)
        Assert.Contains("Body text", Queued)
        ' An unknown user is refused with the same text as a wrong password.
        Assert.Equal("Error:Access Denied", CallMethod("AddMessageAndHeaders", "UserName", "nobody", "Password", "x", "AccountID", "A1", "TriggerID", "",
            "MimeText", "Body", "Headers", ""))
    End Sub

    <Fact>
    Public Sub IsNewMessageGivesTheStoredRecordNumberOrZero()
        ' The UID is read back because AddStored generates it.
        Dim Rec As Long = AddStored("Stored", Mime("Stored"))
        Dim Uid As String = CStr(Scalar("MessageStore", "SELECT UID FROM MessageStore WHERE RecordNo=@p0", Rec))
        ' IsNewMessage takes no credentials. It answers with the stored RecordNo for a known UID
        ' and "0" for an unknown one.
        Assert.Equal(Rec.ToString(), CallMethod("IsNewMessage", "AccountID", "A1", "UID", Uid, "Source", "Mail"))
        Assert.Equal("0", CallMethod("IsNewMessage", "AccountID", "A1", "UID", "<unknown@example.com>", "Source", "Mail"))
    End Sub

    <Fact>
    Public Sub AccountsXmlListsTheUsersOrganisationsAccounts()
        Dim Xml As String = CallMethod("GetAccountsXML", "UserName", "alice", "Password", "secret")
        Assert.Contains("<AccountID>A1</AccountID>", Xml)
        Assert.Contains("<AccountID>A2</AccountID>", Xml)
        Assert.Contains("<TriggerID>T1</TriggerID>", Xml)
        ' The WithoutTriggers variant lists the same accounts but leaves out their triggers.
        Dim Plain As String = CallMethod("GetAccountsXMLWithoutTriggers", "UserName", "alice", "Password", "secret")
        Assert.Contains("<AccountID>A1</AccountID>", Plain)
        Assert.DoesNotContain("<TriggerID>", Plain)
        ' admin's Default organisation has no accounts, so the list comes back without any.
        Assert.DoesNotContain("<AccountID>", CallMethod("GetAccountsXML", "UserName", "admin", "Password", "admin"))
        Assert.Equal("Error:Access Denied", CallMethod("GetAccountsXML", "UserName", "alice", "Password", "wrong"))
    End Sub

    <Fact>
    Public Sub TriggersXmlOnlyForTheUsersOwnAccount()
        Dim Xml As String = CallMethod("GetTriggersXML", "UserName", "alice", "Password", "secret", "AccountID", "A1")
        Assert.StartsWith("<Triggers>", Xml.Trim())
        Assert.Contains("<TriggerName>New order</TriggerName>", Xml)
        ' A1 exists but belongs to another organisation, which gives a different error than an
        ' unknown account.
        Assert.Equal("Error:Account not assigned to user", CallMethod("GetTriggersXML", "UserName", "admin", "Password", "admin", "AccountID", "A1"))
        Assert.Equal("Error:Account does not exist", CallMethod("GetTriggersXML", "UserName", "alice", "Password", "secret", "AccountID", "ZZ"))
    End Sub

    <Fact>
    Public Sub UsersXmlListsTheOrganisationsUsers()
        Dim Xml As String = CallMethod("GetUsersXML", "UserName", "alice", "Password", "secret")
        Assert.Contains("<UserName>alice</UserName>", Xml)
        ' Only users of the caller's own organisation are listed.
        Assert.DoesNotContain("<UserName>admin</UserName>", Xml)
        ' No user named carol exists in the seed data.
        Assert.Equal("Error:Access Denied", CallMethod("GetUsersXML", "UserName", "carol", "Password", "secret"))
    End Sub

    <Fact>
    Public Sub FoldersXmlListsTheOrganisationsFolders()
        Dim Xml As String = CallMethod("GetFoldersXML", "UserName", "alice", "Password", "secret")
        Assert.Contains("<ID>F1</ID>", Xml)
        Assert.Contains("<Name>Archive</Name>", Xml)
        Assert.Contains("<Parent>F1</Parent>", Xml)
        ' An empty password is refused.
        Assert.Equal("Error:Access Denied", CallMethod("GetFoldersXML", "UserName", "alice", "Password", ""))
    End Sub

    <Fact>
    Public Sub OrganizationXmlCountsForAnAdministrator()
        ' One stored message makes the counts below exact: Acme has two accounts, one user (admin
        ' belongs to Default) and this message.
        AddStored("One", Mime("One"))
        Dim Xml As String = CallMethod("GetOrganizationXML", "UserName", "admin", "Password", "admin", "OrganizationName", "Acme")
        Assert.Contains("<ID>" & Org & "</ID>", Xml)
        Assert.Contains("<TotalAccounts>2</TotalAccounts>", Xml)
        Assert.Contains("<TotalUsers>1</TotalUsers>", Xml)
        Assert.Contains("<TotalMessages>1</TotalMessages>", Xml)
        Assert.Contains("<LastProcessedDate>2026-12-01", Xml)
        ' Only an administrator may ask; alice is refused even for her own organisation.
        Assert.Equal("Error:Access Denied", CallMethod("GetOrganizationXML", "UserName", "alice", "Password", "secret", "OrganizationName", "Acme"))
        ' This error text has a space after the colon, unlike the others.
        Assert.Equal("Error: Organization Does Not Exist", CallMethod("GetOrganizationXML", "UserName", "admin", "Password", "admin", "OrganizationName", "Nope"))
    End Sub

    <Fact>
    Public Sub SoapCallAnswersAsTheLyncClientsProxyExpects()
        ' Namespace of the service's SOAP messages; the request body, the SOAPAction header and
        ' the result element all use it.
        Const Ns As String = "http://www.mailstore-vendor.example/webservices"
        Dim Envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            $"<GetUsersXML xmlns=""{Ns}""><UserName>alice</UserName><Password>secret</Password></GetUsersXML></soap:Body></soap:Envelope>"
        Using C = Client()
            Dim Request As New HttpRequestMessage(HttpMethod.Post, "Email2DBws.asmx") With {.Content = New StringContent(Envelope, Text.Encoding.UTF8, "text/xml")}
            ' SOAPAction is the namespace plus the method name, wrapped in double quotes.
            Request.Headers.Add("SOAPAction", """" & Ns & "/GetUsersXML""")
            Dim Answer = XDocument.Parse(C.SendAsync(Request).Result.Content.ReadAsStringAsync().Result)
            ' The method's result sits in a GetUsersXMLResult element in the service namespace.
            Assert.Contains("<UserName>alice</UserName>", Answer.Descendants(XName.Get("GetUsersXMLResult", Ns)).Single().Value)
        End Using
    End Sub
End Class
