' The pages of the Email2DB server stand-in (see Program.vb): what Core and the web application call.
Imports MimeKit

Module Pages
    Private Class StoredMessage
        Public RecordNo As Integer
        Public AccountID, TriggerID, FolderID, OrganizationID As String
        Public FromAddress, Subject, Importance, LastError, Mime As String
        Public MessageDate, ProcessDate As Date
        Public Attachments, Match, Success As Boolean
        Public Flags As Integer
    End Class
    Private ReadOnly Messages As New List(Of StoredMessage)

    ''' <summary>Organisations, users, folders, accounts, snippets and the web services address from the shipped data file.</summary>
    Public Sub LoadSeed(ByVal FileName As String)
        Dim Seed As String = File.ReadAllText(FileName)
        Organizations.XML = Section(Seed, "Organizations")
        Users.XML = Section(Seed, "Users")
        Folders.XML = Section(Seed, "Folders")
        Accounts.XML = Section(Seed, "Accounts")
        Snippets.XML = Section(Seed, "Snippets")
        GlobalSettings.WebServicesURL = Section(Seed, "WebServicesURL")
    End Sub

    Private Function Section(ByVal Text As String, ByVal Name As String) As String
        Dim S As Integer = Text.IndexOf("<" & Name & ">"), E As Integer = Text.LastIndexOf("</" & Name & ">")
        If S < 0 Or E < S Then Return ""
        Return Text.Substring(S + Name.Length + 2, E - S - Name.Length - 2).Trim
    End Function

    ''' <summary>The reply body for one request; Status is left at 200 unless the request is refused or names nothing held.</summary>
    Public Function Answer(ByVal C As clsUserClient, ByRef Status As Integer) As String
        C.SplitQueryString()
        If C.PostData.Length > 0 Then C.SplitPostData()
        Dim U As clsUser = Nothing
        If C.AuthUser IsNot Nothing And C.AuthPass IsNot Nothing Then U = Users.UserFromCredentials(C.AuthUser, C.AuthPass)
        If U Is Nothing Then
            If C.Page = "getlicence" Then Return "Error:Invalid user name or password"
            Status = 403 : Return "Error:Access Denied"
        End If
        C.User = U
        C.Admin = U.Admin
        Try
            Return Page(C, U, Status)
        Catch ex As Exception
            ' An unknown ID throws in Core's collections.
            Status = 404
            Return "Error:" & ex.Message
        End Try
    End Function

    Private Function Page(ByVal C As clsUserClient, ByVal U As clsUser, ByRef Status As Integer) As String
        Dim OrgAdmin As Boolean = U.Admin Or U.OrganizationAdmin
        Select Case C.Page
            Case "getlicence" : Return Licence(U)
            Case "getglobals" : Return GlobalSettings.SaveGlobalData(True)
            Case "getorganizations"
                If U.Admin Then Return Organizations.XML
                Return "<Organizations>" & Organizations(U.OrganizationID).XML & "</Organizations>"
            Case "getusers" : Return Users.XMLForOrganization(U)
            Case "getfolders" : Return Folders.UserFoldersXML(U)
            Case "getaccounts" : Return Accounts.XMLForOrganization(U)
            Case "getsnippets"
                Dim X As New StringBuilder("<Snippets>")
                For Each S As clsSnippet In Snippets
                    If U.Admin Or S.OrganizationID = U.OrganizationID Then X.Append(S.XML)
                Next
                Return X.Append("</Snippets>").ToString
            Case "getaccount" : Return Account(C, U).XML
            Case "gettriggers" : Return Account(C, U).Triggers.XML
            Case "gettrigger" : Return Account(C, U).Triggers(C.TriggerID).XML
            Case "getuser" : Return OwnUser(C, U).XML
            Case "getsnippet" : Return Snippets(C.SnippetID).XML
            Case "putglobals"
                If Not U.Admin Then Return Refuse(Status)
                GlobalSettings.LoadGlobalData(True, C.XML)
            Case "putaccount"
                If Exists(Accounts, C.AccountID) Then Account(C, U).XML = C.XML Else Accounts.AddXML(C.XML).OrganizationID = U.OrganizationID
            Case "puttrigger"
                Dim A As clsAccount = Account(C, U)
                If Exists(A.Triggers, C.TriggerID) Then A.Triggers(C.TriggerID).XML = C.XML Else A.Triggers.AddXML(C.XML)
            Case "putuser", "postuser"
                If Exists(Users, C.UserID) Then
                    OwnUser(C, U).XML = C.XML
                ElseIf OrgAdmin Then
                    Dim NewUser As clsUser = Users.AddXML(C.XML)
                    If Not U.Admin Then NewUser.OrganizationID = U.OrganizationID
                Else
                    Return Refuse(Status)
                End If
                If C.Page = "postuser" Then Return "<result>OK</result>"
            Case "putsnippet"
                If Exists(Snippets, C.SnippetID) Then Snippets(C.SnippetID).XML = C.XML Else Snippets.AddXML(C.XML)
            Case "updatefolder"
                Dim F As clsUserFolder
                If Exists(Folders, C.FolderID) Then
                    F = Folders(C.FolderID)
                Else
                    F = New clsUserFolder
                    If C.FolderID.Length > 0 Then F.ID = C.FolderID
                    F.OrganizationID = U.OrganizationID
                    Folders.Add(F)
                End If
                F.Parent = C.ParentFolderID : F.Name = C.Folder : F.Email = C.Email
                F.UserID = If(C.UserID.Length > 0, C.UserID, U.ID) : F.AccountID = C.AccountID
            Case "deleteaccount"
                Dim A As clsAccount = Account(C, U)
                Folders.DeleteForAccount(A)
                Accounts.Remove(A.AccountID)
            Case "deletetrigger" : Account(C, U).Triggers.Remove(Account(C, U).Triggers(C.TriggerID).TriggerID)
            Case "deleteuser"
                Dim Gone As clsUser = OwnUser(C, U)
                If Not OrgAdmin Or Gone Is U Then Return Refuse(Status)
                Folders.DeleteForUser(Gone)
                Users.Remove(Gone.ID)
            Case "enableaccount", "disableaccount" : Account(C, U).Enabled = (C.Page = "enableaccount")
            Case "enabletrigger", "disabletrigger" : Account(C, U).Triggers(C.TriggerID).Enabled = (C.Page = "enabletrigger")
            Case "postorganization"
                If Not U.Admin Then Return Refuse(Status)
                If Exists(Organizations, C.OrganizationID) Then
                    Organizations(C.OrganizationID).XML = C.XML
                Else
                    Dim O As New clsUserOrganization
                    O.XML = C.XML
                    Organizations.Add(O)
                End If
                Return "<result>OK</result>"
            Case "deleteorganization"
                If Not U.Admin Or C.OrganizationID = U.OrganizationID Then Return Refuse(Status)
                Dim O As clsUserOrganization = Organizations(C.OrganizationID)
                Folders.DeleteForOrganization(O)
                For Each A As clsAccount In Accounts.Cast(Of clsAccount).Where(Function(x) x.OrganizationID = O.ID).ToList
                    Accounts.Remove(A.AccountID)
                Next
                For Each Gone As clsUser In Users.Cast(Of clsUser).Where(Function(x) x.OrganizationID = O.ID).ToList
                    Users.Remove(Gone.ID)
                Next
                Organizations.Remove(O.ID)
            Case "runwith" : Return Store(C, U)
            Case "reprocessmessage"
                Dim M As StoredMessage = OneMessage(C, U)
                Process(M, U)
            Case "countmessages" : Return Chosen(C, U).Count.ToString
            Case "getmessages"
                Dim Rows As New StringBuilder
                Dim N As Integer
                For Each M As StoredMessage In Chosen(C, U)
                    N += 1
                    If N < Math.Max(C.FromRow, 1) Or (C.ToRow > 0 And N > C.ToRow) Then Continue For
                    Rows.Append(String.Join(vbTab, {M.RecordNo.ToString, M.Importance, If(M.Attachments, "Y", "N"), M.FolderID, Flat(M.FromAddress),
                        Flat(M.Subject), Format(M.MessageDate, "yyyy-MM-dd HH:mm:ss"), Format(M.ProcessDate, "yyyy-MM-dd HH:mm:ss"), M.Flags.ToString,
                        M.Match.ToString, M.Success.ToString, Flat(M.LastError)})).Append(vbLf)
                Next
                ' Core counts an empty body as failure; an empty page is one line feed.
                Return If(Rows.Length = 0, vbLf, Rows.ToString)
            Case "getmessage" : Return OneMessage(C, U).Mime
            Case "getmessagepreview"
                Dim Msg As MimeMessage = MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(OneMessage(C, U).Mime)))
                Msg.Body = New BodyBuilder With {.TextBody = Msg.TextBody, .HtmlBody = Msg.HtmlBody}.ToMessageBody()
                Return Msg.ToString
            Case "getmonthsummaryfororganization"
                Dim Month As Date = If(C.ToDate.Year > 2099, Now.Date, C.ToDate)
                Dim InMonth = Messages.Where(Function(M) M.OrganizationID = C.OrganizationID And M.ProcessDate.Year = Month.Year And M.ProcessDate.Month = Month.Month).ToList
                If Not U.Admin And C.OrganizationID <> U.OrganizationID Then Return Refuse(Status)
                Return "<In>" & InMonth.Count & "</In><Out>0</Out><Bytes>" & InMonth.Sum(Function(M) CLng(Encoding.UTF8.GetByteCount(M.Mime))) & "</Bytes>"
            Case Else
                Status = 404 : Return "Error:No such page"
        End Select
        Return "OK"
    End Function

    ''' <summary>The licence page of an unregistered installation: this process's own evaluation licence, no serial.</summary>
    Private Function Licence(ByVal U As clsUser) As String
        If MyLicence.EvaluationExpired Then Return "Evaluation Period Expired On: " & Format(MyLicence.EvaluationExpires, "yyyy-MM-dd")
        Dim O As clsUserOrganization = Nothing
        If Exists(Organizations, U.OrganizationID) Then O = Organizations(U.OrganizationID)
        If O Is Nothing Then Return "No Organization"
        Dim X As New clsXML
        X.XMLSectionStart("Licence")
        X.Append(AppTitle, "Title")
        X.Append(GetType(clsServerConnection).Assembly.GetName.Version.ToString, "Build")
        X.Append(MyLicence.RegisteredUser, "RegisteredUser")
        X.Append(MyLicence.SerialNumber, "Serial")
        X.Append(True, "Evaluation")
        X.Append(MyLicence.EvaluationExpires, "EvaluationExpires")
        X.Append(MyLicence.UpdatesUntil, "UpdatesUntil")
        X.Append(MyLicence.Hosted, "Hosted")
        X.Append(MyLicence.ClassNames, "ClassNames")
        X.Append(MyLicence.MaxClients, "MaxClients")
        X.Append(MyLicence.MaxNodes, "MaxNodes")
        X.Append(GlobalSettings.WebServicesURL, "WebServicesURL")
        X.Append(U.ID, "UserID")
        X.Append(O.ID, "UserOrganizationID")
        X.Append(O.Name, "UserOrganization")
        X.Append(U.Email, "UserEmail")
        X.Append(U.Fullname, "UserFullName")
        X.Append(U.Admin, "Admin")
        X.Append(U.OrganizationAdmin, "OrganizationAdmin")
        X.Append(U.LoggedInOnce, "LoggedInOnce")
        X.Append(False, "ClientUpdatesInUse")
        X.XMLSectionEnd("Licence")
        U.LoggedInOnce = True
        Return X.GetXML
    End Function

    ''' <summary>Keeps a message given to process (MIME with Email2DB-AccountID and, if any, Email2DB-TriggerID headers).</summary>
    Private Function Store(ByVal C As clsUserClient, ByVal U As clsUser) As String
        Dim Msg As MimeMessage = MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(C.XML)))
        Dim M As New StoredMessage With {.RecordNo = If(Messages.Count = 0, 1, Messages.Max(Function(x) x.RecordNo) + 1), .Mime = C.XML,
            .AccountID = If(Msg.Headers("Email2DB-AccountID"), ""), .TriggerID = If(Msg.Headers("Email2DB-TriggerID"), ""),
            .FromAddress = Msg.From.ToString, .Subject = If(Msg.Subject, ""), .MessageDate = Msg.Date.LocalDateTime,
            .Importance = Msg.Importance.ToString, .Attachments = Msg.Attachments.Any, .OrganizationID = U.OrganizationID}
        M.FolderID = U.INBoxID
        If Exists(Accounts, M.AccountID) Then
            M.OrganizationID = Accounts(M.AccountID).OrganizationID
            Dim AccountFolder As String = Folders.AccountRootFolderID(Accounts(M.AccountID))
            If AccountFolder.Length > 0 Then M.FolderID = AccountFolder
        End If
        Process(M, U)
        If Msg.Date = DateTimeOffset.MinValue Then M.MessageDate = M.ProcessDate
        Messages.Add(M)
        Return "OK"
    End Function

    ''' <summary>The stand-in runs no actions: a message matches the enabled trigger it names on an account the user may use.</summary>
    Private Sub Process(ByVal M As StoredMessage, ByVal U As clsUser)
        M.ProcessDate = Now
        M.Match = False : M.Success = True : M.LastError = ""
        If Not Exists(Accounts, M.AccountID) OrElse Not Accounts(M.AccountID).UserAccess(U) Then
            M.Success = False : M.LastError = "No account " & M.AccountID
        ElseIf M.TriggerID.Length > 0 Then
            If Exists(Accounts(M.AccountID).Triggers, M.TriggerID) Then
                M.Match = Accounts(M.AccountID).Triggers(M.TriggerID).Enabled
            Else
                M.Success = False : M.LastError = "No trigger " & M.TriggerID
            End If
        End If
    End Sub

    ''' <summary>The messages a store view asks for, newest first.</summary>
    Private Function Chosen(ByVal C As clsUserClient, ByVal U As clsUser) As List(Of StoredMessage)
        Dim Text As String = If(C.SearchText, "").ToLower
        Return Messages.Where(Function(M) (U.Admin Or M.OrganizationID = U.OrganizationID) _
            And (C.AccountID.Length = 0 Or M.AccountID = C.AccountID) And (C.TriggerID.Length = 0 Or M.TriggerID = C.TriggerID) _
            And (C.FolderID.Length = 0 Or C.AccountID.Length > 0 Or M.FolderID = C.FolderID) _
            And M.ProcessDate.Date >= C.FromDate And M.ProcessDate.Date <= C.ToDate _
            And (Not C.ErrorsOnly Or Not M.Success) And (Not C.MatchesOnly Or M.Match) _
            And (Text.Length = 0 Or (M.Subject & " " & M.FromAddress & " " & M.Mime).ToLower.Contains(Text))) _
            .OrderByDescending(Function(M) M.RecordNo).ToList
    End Function

    Private Function OneMessage(ByVal C As clsUserClient, ByVal U As clsUser) As StoredMessage
        Return Messages.First(Function(M) M.RecordNo = C.RecordNo And (U.Admin Or M.OrganizationID = U.OrganizationID))
    End Function

    Private Function Account(ByVal C As clsUserClient, ByVal U As clsUser) As clsAccount
        Dim A As clsAccount = Accounts(C.AccountID)
        If Not A.UserAccess(U) Then Throw New Exception("No access to account " & C.AccountID)
        Return A
    End Function

    ''' <summary>The user named by userid: oneself, or one of the organisation for an organisation administrator.</summary>
    Private Function OwnUser(ByVal C As clsUserClient, ByVal U As clsUser) As clsUser
        Dim Other As clsUser = Users(C.UserID)
        If Other Is U Or U.Admin Or (U.OrganizationAdmin And Other.OrganizationID = U.OrganizationID) Then Return Other
        Throw New Exception("No access to user " & C.UserID)
    End Function

    Private Function Exists(ByVal Items As Object, ByVal ID As String) As Boolean
        If String.IsNullOrEmpty(ID) Then Return False
        Try
            Return Items(ID) IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    Private Function Refuse(ByRef Status As Integer) As String
        Status = 403
        Return "Error:Access Denied"
    End Function

    Private Function Flat(ByVal Text As String) As String
        Return If(Text, "").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function
End Module
