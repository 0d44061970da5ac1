Option Compare Text

''' <summary>
''' Holds one client session with the server: the connection settings, the identity returned at
''' login and a shared HTTP object. Every request passes through HTTPSetPage, so each Get, Put and
''' Delete below sends the credentials as query parameters and leaves its outcome in
''' HTTPTransferredData, HTTPLastError and HTTPLastStatus.
''' </summary>
Public Class clsServerConnection
    Public Server As String = "127.0.0.1"
    Public ServerURL As String ' Not Sure, Use With Caution
    Public ServerBuild As String
    ''' <summary>
    ''' Copied into the HTTP object's ConnectTimeout before every request, so a change takes effect
    ''' on the next call.
    ''' </summary>
    Public TimeOut As Short = 10
    ''' <summary>
    ''' Login overwrites this with GlobalSettings.WebAccessPort before it builds ServerURL, so this
    ''' default does not reach the URL.
    ''' </summary>
    Public Port As Short = 8855
    Public Username As String = ""
    Public Password As String = ""
    ''' <summary>
    ''' Set by Login from Password on every call; this hash, not the plain password, is what goes
    ''' into the request query.
    ''' </summary>
    Public PasswordHash As String
    ''' <summary>
    ''' Becomes True only in UpdateMyLicence, after a licence reply has been parsed.
    ''' </summary>
    Public Connected As Boolean
    Public ConnectedLocal As Boolean
    Public Connecting As Boolean
    Public LoggedInOrganization As String
    Public LoggedInOrganizationID As String
    Public LoggedInUserID As String
    Public LoggedInUserAdmin As Boolean
    Public LoggedInUserOrgAdmin As Boolean
    Public LoggedInEmail As String
    Public LoggedInUserFullName As String
    Public LoggedInOnce As Boolean
    Public WebServicesURL As String
    Public TempPath As String ' Administrator Logging In To Server On Different Machine Need To Know Temp Location To Read/Write Attachments
    Public ClientUpdates As Boolean
    Private HTTP As New Chilkat.Http
    Private HTTPInited As Boolean
    ''' <summary>
    ''' Credential fragment built by Login and appended to every page by HTTPSetPage; it stays empty
    ''' until Login has run.
    ''' </summary>
    Private UserNameURL As String
    ''' <summary>
    ''' Counts calls to Login. HTTPSetPage logs in automatically only while this is zero, so an
    ''' instance tries an automatic login at most once, and later logins must call Login directly.
    ''' </summary>
    Private LoginAttempts As Integer
    ''' <summary>
    ''' Body of the last response, or the library's error text when no body came back; each caller
    ''' must read it before the next request replaces it.
    ''' </summary>
    Public HTTPTransferredData As String = ""
    Public HTTPLastError As String = ""
    Public HTTPLastStatus As Short = 0
    ''' <summary>
    ''' Configures the shared HTTP object once. FirewallType 0 uses the system proxy, 1 an HTTP
    ''' proxy, 2 SOCKS4, and any higher value SOCKS5.
    ''' </summary>
    Private Sub InitHTTP()
        Try
            HTTP.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
            HTTP.UserAgent = "Mozilla/4.0 (compatible; MSIE 9.0; Email2DB)"
            If GlobalSettings.FirewallType > 0 Then
                If GlobalSettings.FirewallType > 1 Then
                    ' For example, FirewallType 3 gives SocksVersion 5 and FirewallType 2 gives 4.
                    HTTP.SocksVersion = IIf(GlobalSettings.FirewallType = 2, 4, 5)
                    HTTP.SocksPort = GlobalSettings.FirewallPort
                    HTTP.SocksHostname = GlobalSettings.FirewallIP
                    HTTP.SocksUsername = GlobalSettings.FirewallUser
                    HTTP.SocksPassword = GlobalSettings.FirewallPassword
                Else
                    HTTP.ProxyDomain = GlobalSettings.FirewallIP
                    HTTP.ProxyPort = GlobalSettings.FirewallPort
                    HTTP.ProxyLogin = GlobalSettings.FirewallUser
                    HTTP.ProxyPassword = GlobalSettings.FirewallPassword
                End If
            End If
            HTTP.FollowRedirects = True
            ' The system proxy is used only when no firewall is configured, so it cannot override
            ' explicit proxy or SOCKS settings.
            HTTP.UseIEProxy = (GlobalSettings.FirewallType = 0)
            HTTP.CookieDir = DDFPath & "Temp\"
            ' Cookies are kept in the Temp folder under DDFPath and sent back on later requests.
            HTTP.SaveCookies = True
            HTTP.SendCookies = True
            HTTP.ConnectTimeout = TimeOut
            ' This is set last, so any exception above leaves it False. The empty Catch swallows
            ' that exception, and HTTPSetPage tries again and reports "Could Not Init HTTP".
            HTTPInited = True
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' An empty argument keeps the current Server, Username or Password. The method fetches the
    ''' licence for this node and returns True only when UpdateMyLicence accepts the reply. Every
    ''' failure is reported through ErrorConnecting, and the method then returns the default False.
    ''' </summary>
    Public Function Login(Optional ByVal ServerAddress As String = "", Optional ByVal ForUserName As String = "", Optional ByVal ForPassword As String = "") As Boolean
        Try
            ' This is incremented before the HTTPGet below, so HTTPSetPage sees a nonzero count
            ' and does not call Login again from inside Login.
            LoginAttempts += 1
            ' MyLicence not told to login so sort it from here and pass it as neccessary (Only clsServerConnection Does This)
            If MyLicence Is Nothing Then
                ' The licence object is needed here: its NodeName goes into the request, and
                ' UpdateMyLicence writes the reply into it.
                MyLicence = New clsLicence
            End If
            If ForUserName.Length > 0 Then
                Username = ForUserName.Trim
            End If
            If ForPassword.Length > 0 Then
                Password = ForPassword.Trim
            End If
            ' Always Hash It
            PasswordHash = MD5Hash(Password)
            Port = GlobalSettings.WebAccessPort
            If ServerAddress.Length > 0 Then
                Server = ServerAddress
            End If
            ServerURL = "https://" & Server & ":" & Port.ToString.Trim & "/"
            LoggedInUserAdmin = False
            Connecting = True
            Connected = False
            ' For example, username "admin" produces "username=admin&password=" followed by the
            ' URL-encoded hash.
            UserNameURL = "username=" & URLEncode(Username)
            UserNameURL = UserNameURL & "&password=" & URLEncode(PasswordHash)
            If HTTPGet("getlicence.xml?nodename=" & MyLicence.NodeName) = True Then
                If HTTP.LastStatus = 200 Then
                    ' The server can report a failure in a 200 body that starts with "Error:". Mid
                    ' from position 7 drops those six characters, so "Error:Bad password" is
                    ' reported as "Bad password".
                    If Mid(HTTPTransferredData, 1, 6) = "Error:" Then
                        ErrorConnecting(Mid(HTTPTransferredData, 7))
                    Else
                        If UpdateMyLicence(HTTPTransferredData) = True Then
                            Return True
                        End If
                    End If
                Else
                    ErrorConnecting("Not Authorised")
                End If
            Else
                ' The Short status is converted to text, so the message is just the number, for
                ' example "0" when no response was received.
                ErrorConnecting(HTTPLastStatus)
            End If
        Catch
            SystemError("clsServerConnection.Login")
        End Try
    End Function
    ''' <summary>
    ''' Sends a GET to the built URL. The method returns True only when a body came back with status
    ''' 200. A null body stores the error text in both HTTPTransferredData and HTTPLastError. A
    ''' non-200 body is kept in HTTPTransferredData, and the method returns False.
    ''' </summary>
    Public Function HTTPGet(ByVal Page As String) As Boolean
        Try
            ' Build The URL
            Page = HTTPSetPage(Page)
            ' An empty URL means that initialisation, the automatic login or the server and
            ' username check failed, and that step has already set HTTPLastError.
            If Page.Length = 0 Then
                Return False
            End If
            HTTP.ConnectTimeout = TimeOut
            HTTPTransferredData = HTTP.QuickGetStr(Page)
            HTTPLastStatus = HTTP.LastStatus ' 200 Is Good
            If HTTPTransferredData Is Nothing Then
                HTTPTransferredData = HTTP.LastErrorText
                HTTPLastError = HTTPTransferredData
            Else
                If HTTP.LastStatus = 200 Then
                    Return True
                End If
            End If
        Catch
            HTTPLastError = Err.Description
        End Try
    End Function
    ''' <summary>
    ''' Works like HTTPGet, but sends Data as the body of a PUT with content type text/xml. The
    ''' response body goes into HTTPTransferredData, and the method returns True only on status 200.
    ''' </summary>
    Public Function HTTPPut(ByVal Page As String, ByRef Data As String) As Boolean
        Try
            ' Build The URL
            Page = HTTPSetPage(Page)
            If Page.Length = 0 Then
                Return False
            End If
            HTTP.ConnectTimeout = TimeOut
            HTTPTransferredData = HTTP.PutText(Page, Data, "ansi", "text/xml", False, False)
            HTTPLastStatus = HTTP.LastStatus ' 200 Is Good
            If HTTPTransferredData Is Nothing Then
                HTTPTransferredData = HTTP.LastErrorText
                HTTPLastError = HTTPTransferredData
            Else
                If HTTP.LastStatus = 200 Then
                    Return True
                End If
            End If
        Catch
            SystemError("HTTPPut")
        End Try
    End Function
    ''' <summary>
    ''' Initialises the HTTP object if needed, runs the one-time automatic login, clears the last
    ''' error and status, and appends the credentials. For example, "getglobals.xml" becomes
    ''' ServerURL &amp; "getglobals.xml?username=...", and "getuser.xml?userid=7" gets
    ''' "&amp;username=..." appended instead.
    ''' </summary>
    Private Function HTTPSetPage(ByVal Page As String) As String
        Try
            If HTTPInited = False Then InitHTTP()
            If HTTPInited = False Then
                HTTPLastError = "Could Not Init HTTP"
                Return ""
            End If
            If Connected = False And LoginAttempts = 0 Then
                If Server.Length > 0 And Username.Length > 0 And LoginAttempts = 0 Then
                    If Not Login(Server, Username, Password) Then
                        Return ""
                    End If
                Else
                    HTTPLastError = "No Server Or Username Specified"
                    Return ""
                End If
            End If
            ' These are reset here so that after the request they describe only this call and not
            ' an earlier one.
            HTTPLastError = ""
            HTTPLastStatus = 0
            If InStr(1, Page, "?") = 0 Then
                Page = Page & "?" & UserNameURL
            Else
                Page = Page & "&" & UserNameURL
            End If
            Return ServerURL & Page
        Catch
            SystemError("Server.HTTPSetPage")
            Return ""
        End Try
    End Function

#Region "Edit Connection"
    ''' <summary>
    ''' Parses the licence reply. Two plain-text replies are handled first: an expiry notice and "No
    ''' Organization". Both leave the result False. Otherwise the XML fills the title, build,
    ''' licence and logged-in user fields, marks the session connected and downloads all data. The
    ''' result is set before GetAll, so failed downloads do not turn a successful login into a
    ''' failure.
    ''' </summary>
    Private Function UpdateMyLicence(ByVal Text As String) As Boolean
        Try
            Dim MyXML As New clsXML, EvaluationExpires As Date
            ' Expired Message
            If InStr(1, Text, "Evaluation Period Expired On: ") > 0 Then
                ' Right takes the last 10 characters, so the expiry notice must end with a
                ' ten-character date that DateValue can parse in the current culture.
                EvaluationExpires = DateValue(Right(Text, 10))
                SystemErrorLast = "Evaluation Period Expired On : " & EvaluationExpires.ToShortDateString
                If NoMessageBox = False Then
                    MsgBox(SystemErrorLast, vbInformation, MsgBoxTitle)
                    Exit Function
                End If
                Exit Function
            End If
            If Text = "No Organization" Then
                SystemErrorLast = "Error: No Organization Exists For Your User"
                If NoMessageBox = False Then
                    MsgBox(SystemErrorLast, vbExclamation, MsgBoxTitle)
                End If
                Exit Function
            End If
            MyXML.XML = Text
            ' Each Extract fills the named target from its element. The server's Title replaces
            ' MsgBoxTitle for all later message boxes.
            MyXML.Extract(MsgBoxTitle, "Title")
            MyXML.Extract(ServerBuild, "Build")
            MyXML.Extract(MyLicence.RegisteredUser, "RegisteredUser")
            MyXML.Extract(MyLicence.SerialNumber, "Serial")
            MyXML.Extract(MyLicence.EvaluationVersion, "Evaluation")
            MyXML.Extract(MyLicence.EvaluationExpires, "EvaluationExpires")
            MyXML.Extract(MyLicence.UpdatesUntil, "UpdatesUntil")
            MyXML.Extract(MyLicence.Hosted, "Hosted")
            MyXML.Extract(MyLicence.ClassNames, "ClassNames")
            MyXML.Extract(MyLicence.MaxClients, "MaxClients")
            MyXML.Extract(MyLicence.MaxNodes, "MaxNodes")

            MyXML.Extract(WebServicesURL, "WebServicesURL")
            ' A trailing "/" is ensured so that page names can be appended directly.
            If Len(WebServicesURL) > 0 Then WebServicesURL = AppendToEndIfCharMissing(WebServicesURL, "/")

            MyXML.Extract(LoggedInUserID, "UserID")
            MyXML.Extract(LoggedInOrganizationID, "UserOrganizationID")
            MyXML.Extract(LoggedInOrganization, "UserOrganization")
            MyXML.Extract(LoggedInEmail, "UserEmail")
            MyXML.Extract(LoggedInUserFullName, "UserFullName")
            MyXML.Extract(LoggedInUserAdmin, "Admin")
            MyXML.Extract(LoggedInUserOrgAdmin, "OrganizationAdmin")
            MyXML.Extract(LoggedInOnce, "LoggedInOnce")
            ' Organization Evaluation
            If MyLicence.Hosted Then
                MyXML.Extract(MyLicence.EvaluationVersion, "UserOrganizationEvaluation")
                MyXML.Extract(MyLicence.EvaluationExpires, "UserOrganizationEvaluationExpires")
            End If
            MyXML.Extract(ClientUpdates, "ClientUpdatesInUse")
            If MyLicence.Hosted Then
                AppTitle = "Email2DB Cloud Edition"
                MsgBoxTitle = AppTitle
                MyLicence.Subscription = True
            End If
            ' WebServicesURL is copied into GlobalSettings so that code outside this class sees
            ' it.
            GlobalSettings.WebServicesURL = WebServicesURL
            Connected = True
            UpdateMyLicence = True
            ' This runs after Connected is True, so the requests inside GetAll do not trigger the
            ' automatic login.
            GetAll()
        Catch
            SystemError("Server.UpdateMyLicence")
        End Try
    End Function

    ''' <summary>
    ''' Downloads globals, organizations, users, folders, accounts and snippets in turn. Each one is
    ''' loaded straight from HTTPTransferredData before the next request overwrites it. A failed
    ''' download is skipped, and that collection keeps its previous data.
    ''' </summary>
    Public Sub GetAll()
        Try
            If HTTPGet("getglobals.xml") = True Then
                GlobalSettings.LoadGlobalData(True, HTTPTransferredData)
            End If
            If HTTPGet("getorganizations.xml") = True Then
                Organizations.XML = HTTPTransferredData
            End If
            If HTTPGet("getusers.xml") = True Then
                Users.XML = HTTPTransferredData
            End If
            If HTTPGet("getfolders.xml") = True Then
                Folders.XML = HTTPTransferredData
            End If
            If HTTPGet("getaccounts.xml") = True Then
                Accounts.XML = HTTPTransferredData
            End If
            If HTTPGet("getsnippets.xml") = True Then
                Snippets.XML = HTTPTransferredData
            End If
        Catch
            SystemError("Server.LoadData")
        End Try
    End Sub

    ''' <summary>
    ''' Like the Get methods below, this returns True after loading the reply and the default False
    ''' otherwise, leaving the reason in HTTPLastError and HTTPLastStatus.
    ''' </summary>
    Public Function GetGlobalSettings() As Boolean
        If Me.HTTPGet("getglobals.xml") = True Then
            GlobalSettings.LoadGlobalData(True, HTTPTransferredData)
            Return True
        Else
        End If
    End Function
    Public Function PutGlobalSettings() As Boolean
        ' GlobalSettings.SaveGlobalData(True) produces the XML body, and the method returns
        ' HTTPPut's result.
        Return Me.HTTPPut("putglobals.xml", GlobalSettings.SaveGlobalData(True))
    End Function
    Public Function GetOrganizations() As Boolean
        If Me.HTTPGet("getorganizations.xml") = True Then
            Organizations.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetAccounts() As Boolean
        If Me.HTTPGet("getaccounts.xml") = True Then
            Accounts.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetUsers() As Boolean
        If Me.HTTPGet("getusers.xml") = True Then
            Users.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetFolders() As Boolean
        If Me.HTTPGet("getfolders.xml") = True Then
            Folders.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetSnippets() As Boolean
        If Me.HTTPGet("getsnippets.xml") = True Then
            Snippets.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    ''' <summary>
    ''' The passed object is refreshed in place from the server's XML for its AccountID.
    ''' </summary>
    Public Function GetAccount(ByRef ThisAccount As clsAccount) As Boolean
        If Me.HTTPGet("getaccount.xml?accountid=" & ThisAccount.AccountID) = True Then
            ThisAccount.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetTrigger(ByRef ThisTrigger As clsAccountTrigger) As Boolean
        ' A trigger is addressed by its parent account's ID together with its own TriggerID.
        If Me.HTTPGet("gettrigger.xml?accountid=" & ThisTrigger.Parent.AccountID & "&triggerid=" & ThisTrigger.TriggerID) = True Then
            ThisTrigger.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetAccountTriggers(ByRef ThisAccount As clsAccount) As Boolean
        If Me.HTTPGet("gettriggers.xml?accountid=" & ThisAccount.AccountID) = True Then
            ThisAccount.Triggers.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function

    Public Function GetUser(ByRef ThisUser As clsUser) As Boolean
        If Me.HTTPGet("getuser.xml?userid=" & ThisUser.ID) = True Then
            ThisUser.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function GetSnippet(ByRef ThisSnippet As clsSnippet) As Boolean
        If Me.HTTPGet("getsnippet.xml?snippetid=" & ThisSnippet.ID) = True Then
            ThisSnippet.XML = HTTPTransferredData
            Return True
        Else
        End If
    End Function
    Public Function PutAccount(ByRef ThisAccount As clsAccount) As Boolean
        Return Me.HTTPPut("putaccount.xml?accountid=" & ThisAccount.AccountID, ThisAccount.XML)
    End Function
    Public Function PutTrigger(ByRef ThisTrigger As clsAccountTrigger) As Boolean
        Return Me.HTTPPut("puttrigger.xml?accountid=" & ThisTrigger.Parent.AccountID & "&triggerid=" & ThisTrigger.TriggerID, ThisTrigger.XML)
    End Function
    Public Function PutUser(ByRef ThisUser As clsUser) As Boolean
        Return Me.HTTPPut("putuser.xml?userid=" & ThisUser.ID, ThisUser.XML)
    End Function
    Public Function PutSnippet(ByRef ThisSnippet As clsSnippet) As Boolean
        Return Me.HTTPPut("putsnippet.xml?snippetid=" & ThisSnippet.ID, ThisSnippet.XML)
    End Function
    Public Function PutFolder(ByRef ThisFolder As clsUserFolder) As Boolean
        ' A folder is saved with a GET that carries every field in the query string. The name and
        ' email are URL-encoded, and the IDs are sent as they are.
        If Me.HTTPGet("updatefolder.xml?folderid=" & ThisFolder.ID & "&parentid=" & ThisFolder.Parent & "&folder=" & URLEncode(ThisFolder.Name) & "&email=" & URLEncode(ThisFolder.Email) & "&userid=" & ThisFolder.UserID & "&accountid=" & ThisFolder.AccountID) = True Then
            Return True
        Else
        End If
    End Function
    Public Function DeleteAccount(ByVal ThisAccount As clsAccount) As Boolean
        If Me.HTTPGet("deleteaccount.xml?accountid=" & ThisAccount.AccountID) = True Then
            ' The local entry is removed only after the server confirms, so a failed delete leaves
            ' the local collection unchanged.
            Accounts.Remove(ThisAccount.AccountID)
            Return True
        Else
        End If
    End Function
    Public Function DeleteTrigger(ByVal ThisTrigger As clsAccountTrigger) As Boolean
        If Me.HTTPGet("deletetrigger.xml?accountid=" & ThisTrigger.Parent.AccountID & "&triggerid=" & ThisTrigger.TriggerID) = True Then
            ThisTrigger.Parent.Triggers.Remove(ThisTrigger.TriggerID)
            Return True
        Else
        End If
    End Function
    Public Function DeleteUser(ByVal ThisUser As clsUser) As Boolean
        ' The logged-in user cannot be deleted. In that case no request is made, HTTPLastError is
        ' set and the method returns False.
        If ThisUser.ID <> LoggedInUserID Then
            If Me.HTTPGet("deleteuser.xml?userid=" & ThisUser.ID) = True Then
                Users.Remove(ThisUser.ID)
                Return True
            Else
            End If
        Else
            HTTPLastError = "Cannot delete logged in user"
        End If
    End Function
#End Region
    ''' <summary>
    ''' Parses the raw MIME, tags it with the account ID, with the trigger ID when a trigger is
    ''' given, and with a Source header, then PUTs it to runwith.xml. The method returns HTTPPut's
    ''' result, or False if parsing throws.
    ''' </summary>
    Public Function PutMessageMimeToProcess(ByRef ThisAccount As clsAccount, ByRef ThisTrigger As clsAccountTrigger, ByRef Mime As String) As Boolean
        Try
            Dim Msg As New Chilkat.Email
            Msg.SetFromMimeText(Mime)
            Msg.AddHeaderField("Email2DB-AccountID", ThisAccount.AccountID)
            If Not ThisTrigger Is Nothing Then
                Msg.AddHeaderField("Email2DB-TriggerID", ThisTrigger.TriggerID)
            End If
            Msg.AddHeaderField("Source", "DLL")
            Return Me.HTTPPut("runwith.xml", Msg.GetMime)
        Catch
            SystemError("Server.PutMessageMimeToProcess")
        End Try
    End Function
    ''' <summary>
    ''' Builds a new message from the parts given. A body containing "&lt;html" in any case is sent
    ''' as HTML with a plain-text alternative made by HTMLClean, and any other body is sent as plain
    ''' text only. The same tagging and PUT follow as in PutMessageMimeToProcess.
    ''' </summary>
    Public Function PutMessageToProcess(ByRef ThisAccount As clsAccount, ByRef ThisTrigger As clsAccountTrigger, ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String) As Boolean
        Try
            Dim Msg As New Chilkat.Email
            ' JustName and JustAddress split ToAddress into a display name and an address for the
            ' recipient.
            Msg.AddTo(JustName(ToAddress), JustAddress(ToAddress))
            Msg.From = FromAddress
            Msg.Subject = Subject
            If Body.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Msg.AddHtmlAlternativeBody(Body)
                Msg.AddPlainTextAlternativeBody(HTMLClean(Body))
            Else
                Msg.AddPlainTextAlternativeBody(Body)
            End If
            Msg.AddHeaderField("Email2DB-AccountID", ThisAccount.AccountID)
            If Not ThisTrigger Is Nothing Then
                Msg.AddHeaderField("Email2DB-TriggerID", ThisTrigger.TriggerID)
            End If
            Msg.AddHeaderField("Source", "DLL")
            Return Me.HTTPPut("runwith.xml", Msg.GetMime)
        Catch
            SystemError("Server.PutMessageToProcess")
        End Try
    End Function
    ''' <summary>
    ''' Stores the short message in HTTPLastError and a full message naming ServerURL in
    ''' SystemErrorLast. A message box is shown only when NoMessageBox is False.
    ''' </summary>
    Private Sub ErrorConnecting(ByVal MSG As String)
        HTTPLastError = MSG
        SystemErrorLast = "Unable To Connect To " & AppTitle & " Server At: " & ServerURL & " Error: " & MSG
        If NoMessageBox = False Then
            MsgBox(SystemErrorLast, MsgBoxStyle.Exclamation, MsgBoxTitle)
        End If
    End Sub
End Class
