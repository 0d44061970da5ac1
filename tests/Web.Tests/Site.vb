Imports System.Security.Cryptography
Imports System.Text
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The running site (web/start.sh), its data folder, and the data each test starts from.
''' </summary>
Public Module Site
    ''' <summary>
    ''' All tests share this one running site and its database files, which is why test
    ''' parallelization is switched off for the assembly. AddStored also reads back max(RecordNo)
    ''' and expects no other test to insert meanwhile.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8090/"
    ''' <summary>
    ''' The Acme organisation's ID. Reset stores it in both MetaData and MessageStore. The view
    ''' pages take it either as orgid or as a prefix joined straight onto a message GUID.
    ''' </summary>
    Public Const Org As String = "ACME000001"
    ''' <summary>
    ''' Resolved once, when the module is first used. Exec and Scalar build each database path from
    ''' it as the data folder plus the name and ".db3".
    ''' </summary>
    Public ReadOnly Data As String = FindData()
    Public Const LogInsert As String = "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)"

    Private Function FindData() As String
        ' A non-empty WEB_RUN names the run folder and takes precedence; otherwise the data folder
        ' under the repository's web/run is used.
        Dim Run As String = Environment.GetEnvironmentVariable("WEB_RUN")
        If Not String.IsNullOrEmpty(Run) Then Return Path.Combine(Run, "data")
        Return Path.Combine(TestSettings.RepoRoot(), "web", "run", "data")
    End Function

    Public Function Hash(ByVal S As String) As String
        ' Base64 of the MD5 digest of the string's UTF-8 bytes. UserXml stores passwords in this
        ' form, and the validation page id uses it for the message UID.
        Return Convert.ToBase64String(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(S)))
    End Function

    ''' <summary>The key the client sends (002: Test(Core.MyLicence.SerialNumberHash)), from Core on its shipped settings.</summary>
    Public Function ClientSerialHash() As String
        ' Settings must be in place before Core is first touched, so this call comes before
        ' CoreSerialHash is even invoked.
        TestSettings.Ensure()
        Return CoreSerialHash()
    End Function

    ' Kept apart: Mono may run Core's type initializer when it compiles a method that touches Core.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function CoreSerialHash() As String
        Return Core.MyLicence.SerialNumberHash
    End Function

    Private Function Command(ByVal C As SqliteConnection, ByVal Sql As String, ByVal Args() As Object) As SqliteCommand
        ' Binds Args by position, Args(0) to @p0, Args(1) to @p1 and so on, so the SQL must name
        ' its parameters in that style.
        Dim Cmd As New SqliteCommand(Sql, C)
        For I As Integer = 0 To Args.Length - 1
            Cmd.Parameters.AddWithValue("@p" & I, Args(I))
        Next
        Return Cmd
    End Function

    Public Sub Exec(ByVal Db As String, ByVal Sql As String, ByVal ParamArray Args() As Object)
        ' Each call opens and closes its own connection to the named database file, so no
        ' connection or transaction spans two calls.
        Using C As New SqliteConnection("Data Source=" & Path.Combine(Data, Db & ".db3"))
            C.Open()
            Command(C, Sql, Args).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(ByVal Db As String, ByVal Sql As String, ByVal ParamArray Args() As Object) As Object
        Using C As New SqliteConnection("Data Source=" & Path.Combine(Data, Db & ".db3"))
            C.Open()
            Return Command(C, Sql, Args).ExecuteScalar()
        End Using
    End Function

    Public Function OrgXml(ByVal Id As String, ByVal Name As String) As String
        ' The organisation's name, lower-cased, also forms its email domain. Enabled uses -1 as
        ' true, the convention throughout this seed data.
        Return $"<Organization><ID>{Id}</ID><Name>{Name}</Name><EmailAddress>info@{Name.ToLower()}.example</EmailAddress>" &
            "<CreatedOn>2026-01-01 00:00:00</CreatedOn><MaxClients>10</MaxClients><Enabled>-1</Enabled></Organization>"
    End Function

    ''' <summary>
    ''' The password is stored hashed through Hash. Every user gets OrganizationAdmin -1, and only
    ''' the Admin flag decides whether the Admin element is written.
    ''' </summary>
    Public Function UserXml(ByVal Id As String, ByVal Name As String, ByVal Password As String, ByVal OrgId As String, ByVal Admin As Boolean) As String
        Return $"<User><ID>{Id}</ID><UserName>{Name}</UserName><Password>{Hash(Password)}</Password><Fullname>{Name}</Fullname>" &
            $"<Email>{Name}@example.com</Email><OrganizationID>{OrgId}</OrganizationID><OrganizationAdmin>-1</OrganizationAdmin>" &
            If(Admin, "<Admin>-1</Admin>", "") & "</User>"
    End Function

    ''' <summary>
    ''' Two organisations: "Default" with the administrator the server stand-in knows (admin/admin), and
    ''' "Acme" with user alice/secret, two accounts (A1 takes client messages, with trigger T1 and its
    ''' validation V1 asking yes/no with one hidden survey field), two folders.
    ''' </summary>
    Public Sub Reset()
        ' Empty runs first so the inserts below never collide with rows left by an earlier test.
        Empty()
        For Each Db In {"MetaData", "MessageStore"}
            ' Organisation rows go into both databases, since each keeps its own Organizations
            ' table.
            Exec(Db, "INSERT INTO Organizations(ID,Name,XML) VALUES ('1','Default',@p0)", OrgXml("1", "Default"))
            Exec(Db, "INSERT INTO Organizations(ID,Name,XML) VALUES (@p0,'Acme',@p1)", Org, OrgXml(Org, "Acme"))
        Next
        Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('1','admin','1',@p0)", UserXml("1", "admin", "admin", "1", True))
        ' alice belongs to Acme and is no global admin. The web service tests rely on admin, who
        ' is in Default, having no access to Acme's accounts.
        Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('U1','alice',@p0,@p1)", Org, UserXml("U1", "alice", "secret", Org, False))
        ' A1 is the one account with DropBox enabled. It also carries the drop box address and
        ' subject that the web service uses for plain-text messages.
        Exec("MetaData", "INSERT INTO Accounts(AccountID,OrganizationID,OrderBy,XML) VALUES ('A1',@p0,1,@p1)", Org,
            $"<Account><AccountID>A1</AccountID><OrganizationID>{Org}</OrganizationID><Enabled>-1</Enabled><Name>Orders</Name>" &
            "<DropBox>-1</DropBox><DropBoxToAddress>orders@acme.example</DropBoxToAddress><DropBoxSubject>Dropped in</DropBoxSubject></Account>")
        ' A2 has no DropBox element, and the web service refuses client messages for it.
        Exec("MetaData", "INSERT INTO Accounts(AccountID,OrganizationID,OrderBy,XML) VALUES ('A2',@p0,2,@p1)", Org,
            $"<Account><AccountID>A2</AccountID><OrganizationID>{Org}</OrganizationID><Enabled>-1</Enabled><Name>Support</Name></Account>")
        ' T1 belongs to A1. Its one action, V1, shows yes/no buttons and carries one survey field,
        ' Qty, assigned to Quantity with default 1.
        Exec("MetaData", "INSERT INTO Triggers(AccountID,OrderBy,XML) VALUES ('A1',1,@p0)",
            "<Trigger><TriggerID>T1</TriggerID><TriggerEnabled>-1</TriggerEnabled><TriggerName>New order</TriggerName><Trigger.Actions>" &
            "<Trigger.Action><Class>Validation</Class><ID>V1</ID><ShowYesNoButtons>-1</ShowYesNoButtons><SurveyFieldsXML><Field><Name>Qty</Name>" &
            "<Enabled>Y</Enabled><Prompt>hidden</Prompt><Type>Text</Type><Default>1</Default><AssignTo>Quantity</AssignTo></Field></SurveyFieldsXML>" &
            "</Trigger.Action></Trigger.Actions></Trigger>")
        ' F1 is bound to account A1; F2 hangs under F1 through Parent and has no account.
        Exec("MessageStore", "INSERT INTO Folders(FolderID,FolderName,Parent,AccountID,UserID,Email,OrganizationID,OrderBy) VALUES ('F1','Inbox','','A1','','in@acme.example',@p0,1)", Org)
        Exec("MessageStore", "INSERT INTO Folders(FolderID,FolderName,Parent,AccountID,UserID,Email,OrganizationID,OrderBy) VALUES ('F2','Archive','F1','','','',@p0,2)", Org)
    End Sub

    Private Sub Empty()
        ' Folders and Organizations are cleared in both databases, since each database holds its
        ' own copy of those tables.
        For Each T In {"Organizations", "Users", "Accounts", "Triggers", "Folders"}
            Exec("MetaData", "DELETE FROM " & T)
        Next
        For Each T In {"Organizations", "MessageStore", "SentItems", "MessageLog", "Folders", "PendingClientUpdates", "OutBox"}
            Exec("MessageStore", "DELETE FROM " & T)
        Next
        Exec("EdgeQueue", "DELETE FROM EdgeQueue")
    End Sub

    ''' <summary>The databases as web/start.sh makes them: the shipped web/schema files on empty tables.</summary>
    Public Sub Fresh()
        ' Empty runs before the schema scripts, so the tables must already exist. Each schema file
        ' is then run as a single command through Exec.
        Empty()
        For Each Db In {"MetaData", "MessageStore", "EdgeQueue"}
            Exec(Db, File.ReadAllText(Path.Combine(TestSettings.RepoRoot(), "web", "schema", Db & ".sql")))
        Next
    End Sub

    ''' <summary>A message in the message store; returns its RecordNo.</summary>
    Public Function AddStored(ByVal Subject As String, ByVal MimeText As String, Optional ByVal Matched As Boolean = True, Optional ByVal Succeeded As Boolean = True,
                              Optional ByVal Flags As Integer = 0, Optional ByVal Folder As String = "F1", Optional ByVal MessageGuid As String = Nothing) As Long
        ' Position of the blank line that ends the headers. MimeText must contain one, as Mime's
        ' output does.
        Dim Split As Integer = MimeText.IndexOf(vbCrLf & vbCrLf)
        ' Headers keep the CRLF ending their last line (Split + 2), and Body starts after the
        ' blank line (Split + 4). For example, for "A: b" CRLF CRLF "Hi", Split is 4, Headers is
        ' "A: b" plus CRLF, and Body is "Hi". A fresh GUID is used unless MessageGuid is given,
        ' and the UID is always a new bracketed address.
        Exec("MessageStore", "INSERT INTO MessageStore(Guid,UID,Source,OrganizationID,AccountID,FolderID,TriggerID,Subject,FromAddress,ToAddress," &
            "Importance,Sensitivity,MessageDate,ProcessedDate,MessageFlags,MessageSize,TriggerMatch,TriggerSuccess,TriggerError,Attachments," &
            "Keywords,MessageDigest,HasFullBody,Headers,Body) VALUES (@p0,@p1,'Mail',@p2,'A1',@p3,'T1',@p4,'bob@example.com','orders@acme.example'," &
            "1,0,'2026-12-01 10:00:00','2026-12-01 10:01:00',@p5,@p6,@p7,@p8,'',0,'','',1,@p9,@p10)",
            If(MessageGuid, Guid.NewGuid().ToString()), "<" & Guid.NewGuid().ToString() & "@example.com>", Org, Folder, Subject, Flags, MimeText.Length,
            Matched, Succeeded, MimeText.Substring(0, Split + 2), MimeText.Substring(Split + 4))
        ' The new row's RecordNo is read back as the largest one, which holds only while nothing
        ' else inserts in between.
        Return CLng(Scalar("MessageStore", "SELECT max(RecordNo) FROM MessageStore"))
    End Function

    Public Function Mime(ByVal Subject As String, Optional ByVal Body As String = "Hello") As String
        ' Headers and body are separated by a blank CRLF line, the split AddStored depends on. A
        ' new Message-ID on each call keeps the messages apart.
        Return "From: Bob <bob@example.com>" & vbCrLf & "To: orders@acme.example" & vbCrLf & "Subject: " & Subject & vbCrLf & "Message-ID: <" & Guid.NewGuid().ToString() &
            "@example.com>" & vbCrLf & "Date: Tue, 01 Dec 2026 10:00:00 +0000" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & Body & vbCrLf
    End Function

    Public Function Client() As HttpClient
        ' Each client has its own cookie container, so cookies carry over only between requests on
        ' the same client. Fetch and CallMethod start afresh on every call.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = True}) With {
            .BaseAddress = New Uri(Url), .Timeout = TimeSpan.FromSeconds(100)}
    End Function

    ''' <summary>A web method through the service's HttpPost form; the answer's text.</summary>
    Public Function CallMethod(ByVal Method As String, ByVal ParamArray NameValues() As String) As String
        Dim Form As New List(Of KeyValuePair(Of String, String))
        ' NameValues alternates name and value; an odd count makes the last pair read past the end
        ' of the array.
        For I As Integer = 0 To NameValues.Length - 1 Step 2
            Form.Add(New KeyValuePair(Of String, String)(NameValues(I), NameValues(I + 1)))
        Next
        Using C = Client()
            Dim R = C.PostAsync("Email2DBws.asmx/" & Method, New FormUrlEncodedContent(Form)).Result
            Dim Text As String = R.Content.ReadAsStringAsync().Result
            ' A failed status fails the test, with the response body as its message.
            Assert.True(R.IsSuccessStatusCode, Text)
            Dim X = XDocument.Parse(Text).Root
            ' An answer whose root is marked xsi:nil comes back as Nothing; otherwise the root
            ' element's text content is returned.
            Return If(X.Attribute(XName.Get("nil", "http://www.w3.org/2001/XMLSchema-instance")) IsNot Nothing, Nothing, X.Value)
        End Using
    End Function

    Public Function Fetch(ByVal PathAndQuery As String) As String
        Using C = Client()
            ' Blocks until the response arrives and returns its body as text; GetStringAsync
            ' throws on a failed status.
            Return C.GetStringAsync(PathAndQuery).Result
        End Using
    End Function
End Module
