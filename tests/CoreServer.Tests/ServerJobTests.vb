''' <summary>Core's server jobs (clsServerConnection, clsAccount, clsAccountTrigger, clsMessageStoreView) against the server stand-in.</summary>
Public Class ServerJobTests
    ''' <summary>
    ''' Every test here expects the shared connection Server to be logged in once Ensure returns.
    ''' Objects the tests create stay on the server for later tests.
    ''' </summary>
    Public Sub New()
        ServerSettings.Ensure()
    End Sub

    <Fact>
    Public Sub LoginTakesTheServersLicenceAndUserAndRefusesAWrongPassword()
        ' The shared login is user 1 of the Default organisation with admin rights. It holds the
        ' server's licence: an evaluation with no serial.
        Assert.True(Server.Connected)
        Assert.Equal("1", Server.LoggedInUserID)
        Assert.Equal("Default", Server.LoggedInOrganization)
        Assert.True(Server.LoggedInUserAdmin)
        Assert.True(MyLicence.EvaluationVersion)
        Assert.Equal("", MyLicence.SerialNumber)
        Assert.EndsWith("/", Server.WebServicesURL)

        Dim Other As New clsServerConnection
        ' A wrong password fails, leaves this connection disconnected and keeps the server's
        ' refusal text in HTTPLastError.
        Assert.False(Other.Login("127.0.0.1", "admin", "wrong"))
        Assert.False(Other.Connected)
        Assert.Contains("Invalid user name or password", Other.HTTPLastError)
    End Sub

    <Fact>
    Public Sub GetAllAndSingleGetsLoadTheServersObjects()
        ' GetAll fills the shared Accounts, Users and Folders collections, keyed by the server's
        ' IDs.
        Server.GetAll()
        Dim A As clsAccount = Accounts("A1")
        Assert.Equal("Orders", A.Name)
        Assert.Equal("Administrator", Users("1").Fullname)
        Assert.Equal("Inbox", Folders("F1").Name)

        ' GetAccountTriggers fills the account's Triggers, keyed by ID, with their actions rebuilt
        ' as typed objects, as the type name below shows.
        Assert.True(Server.GetAccountTriggers(A))
        Dim T As clsAccountTrigger = A.Triggers("T1")
        Assert.Equal("New order", T.Name)
        Assert.Equal("Email2DBCore.Email2DB.clsActionExIMSend", T.ActionList(1).ToString)

        ' GetAccount and GetTrigger reload the object in place, so the server's values overwrite
        ' the local renames.
        A.Name = "changed here"
        Assert.True(Server.GetAccount(A))
        Assert.Equal("Orders", A.Name)
        T.Name = "changed here"
        Assert.True(Server.GetTrigger(T))
        Assert.Equal("New order", T.Name)
        ' GetUser fills a user known only by its ID.
        Dim U As New clsUser With {.ID = "1"}
        Assert.True(Server.GetUser(U))
        Assert.Equal("admin", U.UserName)
    End Sub

    <Fact>
    Public Sub AccountsAreSavedDisabledEnabledAndDeleted()
        ' A body holding "=" and "&" must still reach the server as XML, not as form fields.
        Dim A As New clsAccount With {.Name = "Support", .Details = "queue=2&priority=high"}
        ' Save stores the account and gives it the AccountID that GetAccounts then uses as its
        ' key.
        Assert.True(A.Save())
        Assert.True(Server.GetAccounts())
        Assert.Equal("Support", Accounts(A.AccountID).Name)
        Assert.Equal("queue=2&priority=high", Accounts(A.AccountID).Details)

        ' The disabled state is checked after a reload. After EnableOnServer the local flag is
        ' already True before any reload, and the reload keeps it.
        Assert.True(Accounts(A.AccountID).DisableOnServer())
        Server.GetAccounts()
        Assert.False(Accounts(A.AccountID).Enabled)
        Assert.True(Accounts(A.AccountID).EnableOnServer())
        Assert.True(Accounts(A.AccountID).Enabled)
        Server.GetAccounts()
        Assert.True(Accounts(A.AccountID).Enabled)

        ' The deleted account is missing after the reload, and GetAccount on the old object then
        ' fails.
        Assert.True(Server.DeleteAccount(Accounts(A.AccountID)))
        Server.GetAccounts()
        Assert.DoesNotContain(Accounts.Cast(Of clsAccount), Function(x) x.AccountID = A.AccountID)
        Assert.False(Server.GetAccount(A))
    End Sub

    <Fact>
    Public Sub TriggersAreSavedDisabledEnabledAndDeleted()
        Dim A As New clsAccount With {.Name = "Invoices"}
        A.Save()
        Dim T As New clsAccountTrigger With {.Name = "Paid", .SubjectLineLIKE = "Paid*"}
        A.Triggers.Add(T)
        Assert.True(T.Save())
        ' The local copy is removed so the lookup below can only find the trigger reloaded from
        ' the server.
        A.Triggers.Remove(T.TriggerID)
        Assert.True(Server.GetAccountTriggers(A))
        Assert.Equal("Paid*", A.Triggers(T.TriggerID).SubjectLineLIKE)

        Assert.True(A.Triggers(T.TriggerID).DisableOnServer())
        Server.GetAccountTriggers(A)
        Assert.False(A.Triggers(T.TriggerID).Enabled)
        Assert.True(A.Triggers(T.TriggerID).EnableOnServer())
        Assert.True(A.Triggers(T.TriggerID).Enabled)
        Server.GetAccountTriggers(A)
        Assert.True(A.Triggers(T.TriggerID).Enabled)

        Assert.True(Server.DeleteTrigger(A.Triggers(T.TriggerID)))
        Server.GetAccountTriggers(A)
        Assert.Equal(0, A.Triggers.Count)
    End Sub

    <Fact>
    Public Sub UsersAreSavedAndDeletedButNotTheLoggedInOne()
        ' The password is stored as its MD5 hash, while the login below passes the plain text.
        Dim U As New clsUser With {.UserName = "clerk", .Password = MD5Hash("clerk"), .Fullname = "Clerk", .OrganizationID = "1"}
        Assert.True(Server.PutUser(U))
        Assert.True(Server.GetUsers())
        Assert.Equal("Clerk", Users(U.ID).Fullname)
        Assert.True(New clsServerConnection().Login("127.0.0.1", "clerk", "clerk"))

        Assert.True(Server.DeleteUser(Users(U.ID)))
        Server.GetUsers()
        Assert.DoesNotContain(Users.Cast(Of clsUser), Function(x) x.ID = U.ID)
        ' Deleting user 1, the one this connection is logged in as, is refused.
        Assert.False(Server.DeleteUser(Users("1")))
    End Sub

    <Fact>
    Public Sub SnippetsFoldersAndGlobalSettingsAreSaved()
        ' Snippets and folders get their IDs when put, and the reloaded collections are keyed by
        ' those IDs.
        Dim S As New clsSnippet With {.Name = "Signature", .OrganizationID = "1"}
        Assert.True(Server.PutSnippet(S))
        Assert.True(Server.GetSnippets())
        Assert.Equal("Signature", Snippets(S.ID).Name)

        Dim F As New clsUserFolder With {.Name = "Archive", .Parent = "F1", .UserID = "1", .Email = "archive@example.com"}
        Assert.True(Server.PutFolder(F))
        Assert.True(Server.GetFolders())
        Assert.Equal("Archive", Folders(F.ID).Name)
        Assert.Equal("F1", Folders(F.ID).Parent)

        ' The value is cleared locally between put and get, so the check can pass only by reading
        ' it back from the server.
        GlobalSettings.AdminEmail = "ops@example.com"
        Assert.True(Server.PutGlobalSettings())
        GlobalSettings.AdminEmail = ""
        Assert.True(Server.GetGlobalSettings())
        Assert.Equal("ops@example.com", GlobalSettings.AdminEmail)
    End Sub

    <Fact>
    Public Sub SubmittedMessagesAreCountedListedAndReturnedByTheMessageStoreView()
        Server.GetAll()
        Dim A As clsAccount = Accounts("A1")
        Server.GetAccountTriggers(A)
        ' A random marker used as search text limits the view to this test's messages, since
        ' messages from other tests stay on the server.
        Dim Marker As String = Guid.NewGuid.ToString("N")
        Assert.True(Server.PutMessageToProcess(A, A.Triggers("T1"), "buyer@example.com", "orders@example.com", "Order " & Marker, "Two boxes"))
        Dim Mime As String = "From: shop@example.com" & vbCrLf & "To: orders@example.com" & vbCrLf & "Subject: Reorder " & Marker & vbCrLf & vbCrLf & "One box" & vbCrLf
        ' The second message is sent as raw MIME with no trigger.
        Assert.True(Server.PutMessageMimeToProcess(A, Nothing, Mime))

        ' CreateView runs the search and fills CurrentMessageView with the first page, newest
        ' first, so the MIME message leads.
        Dim View As New clsMessageStoreView With {.ForAccount = A, .ForFolder = Nothing, .SearchText = Marker}
        View.CreateView()
        Assert.Equal(2, View.TotalMessages)
        Assert.Equal(1, View.PageNumber)
        Dim Newest As DataRow = View.CurrentMessageView.Rows(0)
        Assert.Equal("Reorder " & Marker, Newest("Subject"))
        ' Match is False for the message sent without a trigger and True for the one sent through
        ' T1.
        Assert.False(Newest("Match"))
        Assert.True(View.CurrentMessageView.Rows(1)("Match"))
        ' The row's Record Number picks the message whose raw MIME GetMessageMime returns.
        Assert.Contains("One box", View.GetMessageMime(Newest("Record Number")))

        ' Only trigger matches remain, and TotalMessages counts them alone.
        View.ShowTriggerMatchesOnly = True
        View.CreateView()
        Assert.Equal(1, View.TotalMessages)
        Assert.Equal("Order " & Marker, View.CurrentMessageView.Rows(0)("Subject"))
    End Sub

    <Fact>
    Public Sub TheMessageStoreViewPagesThroughTheMessages()
        Dim A As clsAccount = Accounts("A1")
        Dim Marker As String = Guid.NewGuid.ToString("N")
        For Each Subject As String In {"First ", "Second ", "Third "}
            Server.PutMessageToProcess(A, Nothing, "buyer@example.com", "orders@example.com", Subject & Marker, "Body")
        Next
        Dim View As New clsMessageStoreView With {.ForAccount = A, .ForFolder = Nothing, .SearchText = Marker, .PageSize = 2}
        View.CreateView()
        ' Three messages at two per page give two pages, the second holding one row. Because the
        ' newest comes first, First lands on the last page.
        Assert.Equal(2, View.TotalPages)
        Assert.Equal(2, View.CurrentMessageView.Rows.Count)

        ' NextPage and PreviousPage load the new page and return True, or return False at either
        ' end.
        Assert.True(View.NextPage())
        Assert.Equal(1, View.CurrentMessageView.Rows.Count)
        Assert.Equal("First " & Marker, View.CurrentMessageView.Rows(0)("Subject"))
        Assert.False(View.NextPage())

        Assert.True(View.PreviousPage())
        Assert.Equal("Third " & Marker, View.CurrentMessageView.Rows(0)("Subject"))
        Assert.False(View.PreviousPage())
    End Sub

    <Fact>
    Public Sub AFirstCallOnAConnectionLogsInBeforeItAsks()
        ' Only credentials are set, and the first request logs in by itself.
        Dim Other As New clsServerConnection With {.Username = "admin", .Password = "admin"}
        Assert.True(Other.GetUsers())
        Assert.True(Other.Connected)
        Assert.Equal("1", Other.LoggedInUserID)
    End Sub

    <Fact>
    Public Sub AnHttpProxyInTheSettingsCarriesTheRequests()
        ' A one-shot listener on a fixed loopback port records the first request line and answers
        ' 502, so the login fails without reaching any real host.
        Dim Proxy As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 18855)
        Proxy.Start()
        Dim Asked = Threading.Tasks.Task.Run(Function()
                                                 Using C = Proxy.AcceptTcpClient()
                                                     Dim Line As String = New IO.StreamReader(C.GetStream()).ReadLine()
                                                     Dim Reply() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 502 Bad Gateway" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                                                     C.GetStream().Write(Reply, 0, Reply.Length)
                                                     Return Line
                                                 End Using
                                             End Function)
        ' These settings route requests through the listener. They are reset in Finally because
        ' GlobalSettings is shared with the other tests.
        GlobalSettings.FirewallType = 1 : GlobalSettings.FirewallIP = "127.0.0.1" : GlobalSettings.FirewallPort = 18855
        Try
            Assert.False(New clsServerConnection().Login("email2db.invalid", "admin", "admin"))
        Finally
            GlobalSettings.FirewallType = 0
            Proxy.Stop()
        End Try
        Assert.True(Asked.Wait(5000))
        ' The host name arrives in a CONNECT request line, showing that the login was sent through
        ' the proxy.
        Assert.StartsWith("CONNECT email2db.invalid:", Asked.Result)
    End Sub
End Class
