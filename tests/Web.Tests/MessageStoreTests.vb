''' <summary>
''' The web message store: login, then the message list with its folder tree, accounts panel, search and menu.
''' The list opens on the organisation's first sub-folder (F2, Archive).
''' </summary>
Public Class MessageStoreTests
    ''' <summary>
    ''' xUnit creates a new instance for each fact, so Reset runs before every test rather than once
    ''' per class.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Cuts out the message grid so the checks see only its rows, not menu or tree text holding the
    ''' same words. Singleline lets . cross line breaks, the lazy .*? ends at the first
    ''' &lt;/table&gt;, and a page with no grid gives an empty string.
    ''' </summary>
    Private Shared Function Grid(ByVal Page As String) As String
        Return Regex.Match(Page, "<table id=""MessageGrid"">.*?</table>", RegexOptions.Singleline).Value
    End Function

    ' Each row's check box value by the row's RecordNo (its first column).
    Private Shared Function Boxes(ByVal Page As String) As Dictionary(Of Long, String)
        ' Maps each row's number, taken from the cell right after its check box, to that box's
        ' decoded value, which is what MessageGrid$sel must carry in a post. For value="k7"
        ' /></td><td>42</td> the entry maps 42 to k7. A repeated number makes ToDictionary throw.
        Return Regex.Matches(Grid(Page), "value=""([^""]*)""[^>]*/></td><td>(\d+)</td>").Cast(Of Match)() _
            .ToDictionary(Function(M) Long.Parse(M.Groups(2).Value), Function(M) HttpUtility.HtmlDecode(M.Groups(1).Value))
    End Function

    ' Whether the menu item's link is shown bold.
    Private Shared Function Bold(ByVal Page As String, ByVal Item As String) As Boolean
        ' Item goes into the pattern unescaped, which suits plain names like miMatched. It must be
        ' followed by the &#39;) that ends its postback link, and font-weight:bold must come
        ' before that tag's next >, so only the link's own style counts.
        Return Regex.IsMatch(Page, Item & "&#39;\)""[^>]*font-weight:bold")
    End Function

    ''' <summary>
    ''' Address holds the URI of the last request, so a redirect to the login page shows there.
    ''' After login only the F2 message is listed, because the list opens on F2.
    ''' </summary>
    <Fact>
    Public Sub LoginShowsTheOpenFoldersMessagesUntilLogout()
        AddStored("Order one", Mime("Order one"), Folder:="F2")
        AddStored("Order two", Mime("Order two"), Folder:="F1")
        Dim B As New Browser()
        Assert.Contains("Your username or password is incorrect.", B.Login("alice", "wrong"))
        B.Open("/messagestore.aspx")
        Assert.EndsWith("/messagestorelogin.aspx", B.Address)
        Dim List As String = Grid(B.Login("alice", "secret"))
        Assert.EndsWith("/messagestore.aspx", B.Address)
        Assert.Contains("Order one", List)
        Assert.DoesNotContain("Order two", List)
        Assert.Contains(">Inbox</a>", B.Page)
        Assert.Contains(">New order</a>", B.Page)
        B.Click("Menu", "miLogout")
        Assert.EndsWith("/messagestorelogin.aspx", B.Address)
        B.Open("/messagestore.aspx")
        Assert.EndsWith("/messagestorelogin.aspx", B.Address)
    End Sub

    ' A fresh install: the shipped first data lets the administrator in to the sample account, and Test answers.
    <Fact>
    Public Sub FreshDatabasesLetTheShippedAdministratorIn()
        Fresh()
        Dim B As New Browser()
        B.Login("admin", "admin")
        Assert.EndsWith("/messagestore.aspx", B.Address)
        Assert.Contains(">Orders</a>", B.Page)
        Assert.Equal("OK", CallMethod("Test", "Authentication", ClientSerialHash()))
    End Sub

    ''' <summary>
    ''' Each click's choice lasts for the session. Choosing A1 replaces the F1 filter and lists both
    ''' folders, the search then narrows A1's list, and A2 with the search cleared shows neither
    ''' order.
    ''' </summary>
    <Fact>
    Public Sub FolderAccountAndSearchChooseTheMessages()
        AddStored("Order one", Mime("Order one"), Folder:="F2")
        AddStored("Order two", Mime("Order two"), Folder:="F1")
        Dim B As New Browser()
        B.Login("alice", "secret")
        Dim List As String = Grid(B.Click("Tree", "F1"))
        Assert.Contains("Order two", List)
        Assert.DoesNotContain("Order one", List)
        List = Grid(B.Click("PanelAccounts", "A1"))
        Assert.Contains("Order two", List)
        Assert.Contains("Order one", List)
        ' The search box is the event target with an empty argument, and its text goes in the same
        ' post.
        List = Grid(B.Click("txtSearch", "", "txtSearch", "one"))
        Assert.Contains("Order one", List)
        Assert.DoesNotContain("Order two", List)
        Assert.DoesNotContain("Order", Grid(B.Click("PanelAccounts", "A2", "txtSearch", "")))
    End Sub

    ''' <summary>
    ''' The two menu items toggle and combine. Matched on shows both matched rows. Adding Failed
    ''' leaves only "Matched failed", with both items bold. Turning Matched off still leaves only
    ''' "Matched failed", and turning Failed off brings "Not matched" back.
    ''' </summary>
    <Fact>
    Public Sub MatchedAndFailedMenuItemsFilterTheList()
        AddStored("Matched ok", Mime("Matched ok"), Matched:=True, Succeeded:=True, Folder:="F2")
        AddStored("Not matched", Mime("Not matched"), Matched:=False, Succeeded:=True, Folder:="F2")
        AddStored("Matched failed", Mime("Matched failed"), Matched:=True, Succeeded:=False, Folder:="F2")
        Dim B As New Browser()
        B.Login("alice", "secret")
        Dim List As String = Grid(B.Click("Menu", "miMatched"))
        Assert.Contains("Matched ok", List)
        Assert.Contains("Matched failed", List)
        Assert.DoesNotContain("Not matched", List)
        List = Grid(B.Click("Menu", "miFailed"))
        Assert.Contains("Matched failed", List)
        Assert.DoesNotContain("Matched ok", List)
        Assert.True(Bold(B.Page, "miMatched") And Bold(B.Page, "miFailed"))
        List = Grid(B.Click("Menu", "miMatched"))
        Assert.DoesNotContain("Not matched", List)
        Assert.Contains("Matched failed", List)
        Assert.Contains("Not matched", Grid(B.Click("Menu", "miFailed")))
    End Sub

    <Fact>
    Public Sub MarkAsReadAndRemoveActOnTheTickedMessage()
        ' AddStored's result is the RecordNo: Boxes uses it as its key, and the SQL checks below
        ' filter on it.
        Dim One As Long = AddStored("Order one", Mime("Order one"), Folder:="F2")
        Dim Two As Long = AddStored("Order two", Mime("Order two"), Folder:="F2")
        Dim B As New Browser()
        B.Login("alice", "secret")
        ' Unread rows are drawn bold, so a bold grid before the post and none after it shows that
        ' the marking reached the list.
        Assert.Contains("font-weight:bold", Grid(B.Page))
        Assert.DoesNotContain("font-weight:bold", Grid(B.Click("Menu", "miMarkAsRead", "MessageGrid$sel", Boxes(B.Page)(Two))))
        ' Only Two was ticked, yet both rows are expected to hold MessageFlags 2.
        Assert.Equal(2L, CLng(Scalar("MessageStore", "SELECT MessageFlags FROM MessageStore WHERE RecordNo=@p0", One)))
        Assert.Equal(2L, CLng(Scalar("MessageStore", "SELECT MessageFlags FROM MessageStore WHERE RecordNo=@p0", Two)))
        ' A newer message arrives between the page shown and Remove posted: the ticked one is removed.
        Dim Ticked As String = Boxes(B.Page)(One)
        Dim Newer As Long = AddStored("Order three", Mime("Order three"), Folder:="F2")
        Exec("MessageStore", "UPDATE MessageStore SET MessageDate='2026-12-02 10:00:00' WHERE RecordNo=@p0", Newer)
        ' Ticked was read before the newer row existed. Remove takes only that row, so the three
        ' stored rows become two.
        Dim List As String = Grid(B.Click("Menu", "miRemove", "MessageGrid$sel", Ticked))
        Assert.DoesNotContain("Order one", List)
        Assert.Contains("Order two", List)
        Assert.Contains("Order three", List)
        Assert.Equal(2L, CLng(Scalar("MessageStore", "SELECT count(*) FROM MessageStore")))
        ' In Sent Items, Remove takes the ticked sent item, not the stored message with the same record number.
        Exec("MetaData", "UPDATE Organizations SET XML=replace(XML,'</Organization>','<SentItemsFolderID>F3</SentItemsFolderID></Organization>') WHERE ID=@p0", Org)
        Exec("MessageStore", "INSERT INTO Folders(FolderID,FolderName,Parent,AccountID,UserID,Email,OrganizationID,OrderBy) VALUES ('F3','Sent Items','','','','',@p0,3)", Org)
        ' The sent item shares Two's RecordNo, so Boxes on the F3 page finds it under the same key
        ' as the stored message.
        Exec("MessageStore", "INSERT INTO SentItems(RecordNo,OrganizationID,AccountID,FolderID,Subject,MessageDate,DateSent,MessageFlags) VALUES (@p0,@p1,'A1','F3','Reply two','2026-12-01 10:00:00','2026-12-01 10:00:00',0)", Two, Org)
        B = New Browser()
        B.Login("alice", "secret")
        B.Click("Tree", "F3")
        Assert.DoesNotContain("Reply two", Grid(B.Click("Menu", "miRemove", "MessageGrid$sel", Boxes(B.Page)(Two))))
        ' Two stored rows remain, so only the sent item went.
        Assert.Equal(2L, CLng(Scalar("MessageStore", "SELECT count(*) FROM MessageStore")))
    End Sub

    ''' <summary>
    ''' The pane starts shown, its frame pointing at the listed message, with &amp; written as
    ''' &amp;amp; in the attribute. miPreview toggles it: hidden, then shown again, and the shown
    ''' state survives a folder change.
    ''' </summary>
    <Fact>
    Public Sub PreviewPaneShowsTheSelectedMessage()
        Dim Rec As Long = AddStored("Order one", Mime("Order one"), Folder:="F2")
        Dim B As New Browser()
        B.Login("alice", "secret")
        Assert.Contains("src=""viewmessage.aspx?orgid=" & Org & "&amp;recordno=" & Rec & """", B.Page)
        B.Click("Menu", "miPreview")
        Assert.Contains("<div id=""PanePreview"" style=""display:none;""", B.Page)
        Assert.Contains(">Hide Reading Pane<", B.Click("Menu", "miPreview"))
        Assert.Contains(">Hide Reading Pane<", B.Click("Tree", "F1"))
    End Sub

    <Fact>
    Public Sub ReprocessAsksTheServerToProcessTheMessageAgain()
        Dim Pw As String = Hash("admin")
        ' The N form of a GUID is 32 hex digits without hyphens, so the subject is unique and
        ' Listed can pick out its line.
        Dim Subject As String = "Again " & Guid.NewGuid().ToString("N")
        Dim Server As New HttpClient(New HttpClientHandler With {.ServerCertificateCustomValidationCallback = Function(M, C, Ch, E) True}) With {
            .BaseAddress = New Uri("https://127.0.0.1:8005/")}
        Dim Put = Server.PutAsync($"runwith.xml?username=admin&password={Pw}", New StringContent(
            "Email2DB-AccountID: A1" & vbCrLf & "Email2DB-TriggerID: T1" & vbCrLf & "Subject: " & Subject & vbCrLf & "From: bob@example.com" & vbCrLf & vbCrLf & "Body" & vbCrLf)).Result
        Assert.True(Put.IsSuccessStatusCode)
        ' A user whose password holds URL characters.
        Dim Root As String = UserXml("U9", "root", "R&D+<1>", "1", True)
        Assert.True(Server.PostAsync($"postuser.xml?username=admin&password={Pw}&userid=U9", New FormUrlEncodedContent({New KeyValuePair(Of String, String)("XML", Root)})).Result.IsSuccessStatusCode)
        Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('U9','root','1',@p0)", Root)
        ' Takes the first line of the server's A1 list that holds Subject, and throws if none
        ' does. Field 0 of that tab-separated line is the record number, and field 7 is compared
        ' after Reprocess.
        Dim Listed = Function() Server.GetStringAsync($"getmessages.xml?username=admin&password={Pw}&accountid=A1").Result.Split(vbLf(0)).First(Function(L) L.Contains(Subject))
        Dim Before() As String = Listed().Split(vbTab(0))
        ' The web row uses the server's record number, so the box ticked below names the server's
        ' message.
        Exec("MessageStore", "INSERT INTO MessageStore(RecordNo,OrganizationID,AccountID,FolderID,Subject,MessageDate,ProcessedDate,MessageFlags,TriggerMatch,TriggerSuccess)" &
            " VALUES (@p0,'1','A1','',@p1,'2026-12-01 10:00:00','2026-12-01 10:00:00',0,1,1)", Long.Parse(Before(0)), Subject)
        Threading.Thread.Sleep(1100)
        Dim B As New Browser()
        B.Login("root", "R&D+<1>")
        Assert.Contains(Subject, Grid(B.Page))
        B.Click("Menu", "miReprocess", "MessageGrid$sel", Boxes(B.Page)(Long.Parse(Before(0))))
        ' Reprocess must change field 7. The pause above keeps more than a second between the two
        ' readings.
        Assert.NotEqual(Before(7), Listed().Split(vbTab(0))(7))
    End Sub
End Class
