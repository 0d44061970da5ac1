' Keeps the program's email accounts in a keyed collection, loads them from XML and writes them
' back, and answers questions that span all accounts. Accounts are stored under their AccountID,
' so they can be reached by 1-based position or by key, and For Each over the class yields them in
' the order they were added. The XML setter clears and rebuilds the collection, then calls
' SetLastChecked so accounts with an immediate schedule are flagged for checking. LastDatesXML
' only updates accounts that are already loaded, so it has to be applied after that load. Other
' members filter accounts for a user or a web service, route incoming addresses to an account, and
' total or reset the daily counters; errors go to SystemError and usually become a Nothing, empty,
' zero or False result.
Option Strict Off
Option Explicit On

Public Class colAccounts
    Implements System.Collections.IEnumerable
    '
    Dim ThisAccount As clsAccount
    '
    ' local variable to hold collection
    Private Collection As New Collection
    '
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the underlying Collection directly, so For Each over colAccounts returns
        ' clsAccount objects in insertion order.
        Return Collection.GetEnumerator()
    End Function
    '
    Public Function Add(ByRef ThisItem As clsAccount) As clsAccount
        Try
            ' AccountID is the key, so adding an account whose ID is already present throws; the
            ' Catch logs it, returns Nothing and leaves the collection unchanged.
            Collection.Add(ThisItem, ThisItem.AccountID)
            Add = ThisItem
        Catch
            SystemError("colAccounts.Add", "")
            Add = Nothing
        End Try
    End Function
    '
    Public Function AddXML(ByRef XML As String) As clsAccount
        Try
            Dim MyAccount As New clsAccount
            ' The AccountID only becomes known once the XML has been parsed into the account, so
            ' the XML must be assigned before the Add that uses it as key.
            MyAccount.XML = XML
            Collection.Add(MyAccount, MyAccount.AccountID)
            AddXML = MyAccount
        Catch
            SystemError("colAccounts.AddXML", "")
            AddXML = Nothing
        End Try
    End Function
    '
    Public ReadOnly Property Count() As Integer
        Get
            Count = Collection.Count()
        End Get
    End Property
    '
    Public Overloads Sub Remove(ByVal Index As Integer)
        '
        ' used when removing from the collection,
        Try
            ' Reading the item first means a bad index fails here, before Remove, and it leaves
            ' ThisAccount pointing at the account being removed.
            ThisAccount = Collection.Item(Index)
            Collection.Remove(Index)
        Catch
            SystemError("colAccounts.Remove", "")
        End Try
    End Sub
    '
    Public Overloads Sub Remove(ByVal Index As String)
        '
        ' used when removing from the collection,
        Try
            ' Same as the integer overload but by AccountID key; an unknown key is logged through
            ' SystemError and nothing is removed.
            ThisAccount = Collection.Item(Index)
            Collection.Remove(Index)
        Catch
            SystemError("colAccounts.Remove", "")
        End Try
    End Sub
    '
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As clsAccount
        Get
            '
            ' used when referencing an element in the collection
            '
            Item = Collection.Item(Index)
        End Get
    End Property
    '
    Default Public Overloads ReadOnly Property Item(ByVal Index As String) As clsAccount
        Get
            ' There is no Try here, unlike most members, so an unknown AccountID key throws to the
            ' caller instead of returning Nothing.
            Item = Collection.Item(Index)
        End Get
    End Property
    '
    Public Property XML() As String
        Get
            Try
                Dim x As New clsXML
                '
                Dim ThisAccount As clsAccount
                '
                x.XMLSectionStart("Accounts")
                ' Each account's own XML is nested inside a single Accounts section; on any
                ' failure the getter returns an empty string, not partial XML.
                For Each ThisAccount In Collection
                    x.AppendXML((ThisAccount.XML), "")
                Next
                '
                x.XMLSectionEnd("Accounts")
                XML = x.GetXML()
            Catch
                SystemError("colAccounts.getXML", "")
                XML = ""
            End Try

        End Get
        Set(ByVal value As String)
            Try
                Dim x As New clsXML
                Dim s As String
                Dim ThisAccount As clsAccount
                '
                s = ""
                ' Clearing comes before parsing, so a value with no Account sections leaves the
                ' collection empty, and a failure part way through keeps only the accounts read so
                ' far.
                Collection.Clear()
                x.XML = value
                ' Each Extract call is expected to put the next Account section into s and to
                ' leave s empty once none remain; the Do loop below stops on that empty result.
                x.Extract(s, "Account", True, False)
                If s.Length > 0 Then
                    Do
                        ThisAccount = New clsAccount
                        ThisAccount.XML = s
                        ' A duplicate AccountID in the input throws here, which jumps to the Catch
                        ' and stops loading the remaining accounts.
                        Collection.Add(ThisAccount, ThisAccount.AccountID)
                        x.Extract(s, "Account", True, False)
                    Loop Until s.Length = 0
                End If
                If Collection.Count > 0 Then
                    ' Flags, across all organizations, the accounts whose schedule is empty or
                    ' starts with "0" so they are checked straight after loading; this is skipped
                    ' when nothing was loaded.
                    Call SetLastChecked("", False)
                End If
            Catch
                SystemError("colAccounts.setXML", "")
            End Try
        End Set
    End Property
    '
    Public ReadOnly Property XMLForOrganization(ByVal ForUser As clsUser) As String
        Get
            Try
                Dim x As New clsXML
                Dim f As Boolean
                Dim ThisAccount As clsAccount
                '
                x.XMLSectionStart("Accounts")
                For Each ThisAccount In Collection
                    ' Admin users see every account, and other users see only accounts with their
                    ' own OrganizationID; f records whether a sample account was among those
                    ' included.
                    If (ThisAccount.OrganizationID = ForUser.OrganizationID) Or (ForUser.Admin) Then
                        If ThisAccount.Sample Then
                            f = True
                        End If
                        x.AppendXML((ThisAccount.XML), "")
                    End If
                Next
                ' When the visible list holds no sample account, the first sample in the whole
                ' collection is appended. Example: a user in organization A, with accounts A1 (not
                ' sample), B1 (sample) and C1 (sample), gets A1 followed by B1 only.
                If Not f Then
                    For Each ThisAccount In Collection
                        If ThisAccount.Sample Then
                            x.AppendXML((ThisAccount.XML), "")
                            Exit For
                        End If
                    Next
                End If
                '
                x.XMLSectionEnd("Accounts")
                XMLForOrganization = x.GetXML()
            Catch
                SystemError("colAccounts.XMLForOrganization", "")
                XMLForOrganization = ""
            End Try

        End Get
    End Property
    '
    Public ReadOnly Property XMLForWebService(ByVal ForUser As clsUser, Optional ByVal ForAccount As clsAccount = Nothing) As String
        Get
            Try
                Dim x As New clsXML
                Dim HasAccess As Boolean
                Dim ThisAccount As clsAccount
                Dim ThisTrigger As clsAccountTrigger
                Dim action As Object
                '
                x.XMLSectionStart("Accounts")
                For Each ThisAccount In Collection
                    HasAccess = False
                    ' With a user, access is decided by the account's UserAccess. Without one,
                    ' only the account whose ID matches ForAccount is included, so ForAccount must
                    ' be given whenever ForUser is Nothing; otherwise the comparison throws and
                    ' the result is an empty string.
                    If ForUser IsNot Nothing Then
                        HasAccess = ThisAccount.UserAccess(ForUser)
                    Else
                        If ThisAccount.AccountID = ForAccount.AccountID Then
                            HasAccess = True
                        End If
                    End If
                    If HasAccess Then
                        ' Unlike the XML property, only a fixed subset of account fields is
                        ' written here, followed by the account's triggers.
                        x.XMLSectionStart("Account")
                        x.Append(ThisAccount.AccountID, "AccountID")
                        x.Append(ThisAccount.Name, "Name")
                        x.Append(ThisAccount.Enabled, "Enabled")
                        x.Append(ThisAccount.Dropbox, "DropBox")
                        x.Append(ThisAccount.DropBoxSubject, "DropBoxSubject")
                        x.Append(ThisAccount.DropBoxToAddress, "DropBoxToAddress")
                        '
                        x.XMLSectionStart("Triggers")
                        For Each ThisTrigger In ThisAccount.Triggers
                            x.XMLSectionStart("Trigger")
                            x.Append(ThisTrigger.TriggerID, "TriggerID")
                            x.Append(ThisTrigger.Name, "Name")
                            x.Append(ThisTrigger.Enabled, "Enabled")
                            '
                            x.XMLSectionStart("ValidationActions")
                            ' Actions are late bound as Object (Option Strict Off), so ClassName,
                            ' Enabled, ID and the other members are resolved at run time. Only
                            ' enabled actions whose ClassName is "Validation" are written, and
                            ' every trigger gets a ValidationActions element even when it is
                            ' empty.
                            For Each action In ThisTrigger.ActionList
                                If action.ClassName = "Validation" Then
                                    If CBool(action.Enabled) Then
                                        '
                                        x.XMLSectionStart("Validation")
                                        x.Append(action.ID, "ID")
                                        x.Append(action.ConfirmationHTML, "ConfirmationHTML")
                                        x.AppendXML(action.SurveyFieldsXML, "SurveyFieldsXML")
                                        x.XMLSectionEnd("Validation")
                                        '
                                    End If
                                End If
                            Next
                            x.XMLSectionEnd("ValidationActions")
                            '
                            x.XMLSectionEnd("Trigger")
                        Next
                        x.XMLSectionEnd("Triggers")
                        '
                        x.XMLSectionEnd("Account")
                    End If
                Next
                '
                x.XMLSectionEnd("Accounts")
                XMLForWebService = x.GetXML()
            Catch
                SystemError("colAccounts.XMLForWebService", "")
                XMLForWebService = ""
            End Try

        End Get
    End Property
    '
    ' ----------------------------------------------------------------------
    ' This Properties store each accounts, last email date so we dont resend emails for the account
    ' ----------------------------------------------------------------------
    '
    Public Property LastDatesXML() As String
        Get
            Try
                Dim x As New clsXML
                Dim ThisAccount As clsAccount
                '
                x.XMLSectionStart("LastDates")
                ' Each account gets an entry with its AccountID and one last-message date for each
                ' source it uses; the SMTPServer flag writes ServerLastEmail under the POP3 tag,
                ' and the setter reads it back from that same tag.
                For Each ThisAccount In Collection
                    x.XMLSectionStart("Account")
                    x.Append(ThisAccount.AccountID, "AccountID")
                    If ThisAccount.IMAP Then
                        x.Append(ThisAccount.IMAPLastEmail, "IMAP")
                    End If
                    If ThisAccount.SMTPServer Then
                        x.Append(ThisAccount.ServerLastEmail, "POP3")
                    End If
                    If ThisAccount.RSS Then
                        x.Append(ThisAccount.RSSLastMessage, "RSS")
                    End If
                    If ThisAccount.EWS Then
                        x.Append(ThisAccount.EWSLastEmail, "EWS")
                    End If
                    x.XMLSectionEnd("Account")
                Next
                '
                x.XMLSectionEnd("LastDates")
                LastDatesXML = x.GetXML()
            Catch
                SystemError("colAccounts.getLastDatesXML", "")
                LastDatesXML = ""
            End Try

        End Get
        Set(ByVal value As String)
            Try
                Dim x As New clsXML
                Dim s, AccountID, TagValue As String
                Dim ThisAccount As clsAccount
                '
                s = ""
                x.XML = value
                ' Entries are read one Account section at a time, and the loop ends when Extract
                ' leaves s empty.
                x.Extract(s, "Account", False, False)
                If s.Length > 0 Then
                    Do
                        AccountID = ExtractTag("AccountID", s)
                        ' Dates are applied only to accounts already held for the stored AccountID.
                        ' Other entries are skipped.
                        ThisAccount = If(Collection.Contains(AccountID), Collection.Item(AccountID), Nothing)
                        If ThisAccount IsNot Nothing Then
                            'After a restart or new load, reset all count to now so no old mail is collected
                            ThisAccount.IMAPLastEmail = Now()
                            ThisAccount.ServerLastEmail = Now()
                            ThisAccount.RSSLastMessage = Now()
                            ' A tag that is present overrides the value just reset to Now, and an
                            ' absent or empty tag leaves Now in place. EWSLastEmail is not reset
                            ' first, so without an EWS tag it keeps the value it already had.
                            TagValue = ExtractTag("IMAP", s)
                            ' CDate throws on a value that is not a date, which jumps to the
                            ' Catch, so later entries in the value are not applied.
                            If TagValue.Length > 0 Then ThisAccount.IMAPLastEmail = CDate(TagValue)
                            TagValue = ExtractTag("POP3", s)
                            If TagValue.Length > 0 Then ThisAccount.ServerLastEmail = CDate(TagValue)
                            TagValue = ExtractTag("RSS", s)
                            If TagValue.Length > 0 Then ThisAccount.RSSLastMessage = CDate(TagValue)
                            TagValue = ExtractTag("EWS", s)
                            If TagValue.Length > 0 Then ThisAccount.EWSLastEmail = CDate(TagValue)
                        End If
                        x.Extract(s, "Account", False, False)
                    Loop Until s.Length = 0
                End If
            Catch
                SystemError("colAccounts.LastDatesXML", "")
            End Try
        End Set
    End Property
    '
    '==============================================================================================================================================
    ' Scheduling must queue account trigger with a All=0
    '==============================================================================================================================================
    '
    Public Sub SetLastChecked(Optional ByVal OrganizationID As String = "", Optional ByRef All As Boolean = False)
        '
        '===========================================================================================================================================
        ' an empty or "0" schedule defaults to checking it
        '===========================================================================================================================================
        '
        Try
            '
            For Each ThisAccount In Collection
                ' An empty OrganizationID matches every account; otherwise only that
                ' organization's accounts are considered.
                If (ThisAccount.OrganizationID = OrganizationID) Or (Len(OrganizationID) = 0) Then
                    ' With All False, a schedule of "" or one starting with "0" qualifies and one
                    ' starting with "1" does not; All True selects every matching account whatever
                    ' its schedule. All is ByRef but is never assigned.
                    If (Mid(ThisAccount.Schedule, 1, 1) = "0") Or (ThisAccount.Schedule.Length = 0) Or (All) Then
                        ThisAccount.MustCheckNow = True
                        ' Along with MustCheckNow, LastChecked is moved back to a fixed early
                        ' date.
                        ThisAccount.LastChecked = DateSerial(2000, 1, 1)
                    End If
                End If
            Next
        Catch
            SystemError("colAccounts.SetLastChecked", "")
        End Try
    End Sub
    '
    Public Sub ResetRecDateFlags()
        ' Resume Next means an account whose Triggers access fails is skipped and the loop carries
        ' on, so the reset never reports errors.
        On Error Resume Next
        For Each ThisAccount In Collection
            ThisAccount.Triggers.ReceivedAfterReset = False
        Next

    End Sub
    '
    Function AccountNoFromID(ByVal ID As String) As Integer
        Dim i As Integer
        '
        Try
            ' Returns the 1-based position that Item(Integer) accepts. Only the argument is
            ' trimmed, not the stored AccountIDs, and 0 is returned when no account matches.
            ID = ID.Trim
            For Each ThisAccount In Collection
                i = i + 1
                If ThisAccount.AccountID = ID Then
                    AccountNoFromID = i
                    Exit For
                End If
            Next
        Catch
            SystemError("colAccounts.AccountNoFromID", "")
        End Try
        '
    End Function
    '
    Function AccountNoForTriggerID(ByVal TriggerID As String) As Integer
        '
        Dim i As Integer
        Dim trg As clsAccountTrigger
        '
        Try
            ' Scans every trigger of every account in order and returns the 1-based position of
            ' the first account that owns the trimmed TriggerID, or 0 if none does.
            TriggerID = TriggerID.Trim
            '
            For Each ThisAccount In Collection
                i = i + 1
                For Each trg In ThisAccount.Triggers
                    If trg.TriggerID = TriggerID Then
                        AccountNoForTriggerID = i
                        Exit Function
                    End If
                Next
            Next
        Catch
            SystemError("colAccounts.AccountNoForTriggerID", "")
        End Try
    End Function
    '
    ' - OrganizationID of Account
    '
    Function OrganizationIDForAccount(ByVal AccountID As String) As String
        '
        Try
            '
            AccountID = AccountID.Trim
            ' An empty string means no account has that trimmed ID.
            OrganizationIDForAccount = ""
            '
            For Each ThisAccount In Collection
                If ThisAccount.AccountID = AccountID Then
                    OrganizationIDForAccount = ThisAccount.OrganizationID
                    Exit For
                End If
            Next
        Catch
            SystemError("colAccounts.OrganizationIDForAccount", "")
            OrganizationIDForAccount = ""
        End Try
    End Function
    '
    ' - Find total triggers in all accounts
    '
    Function TotalTriggers() As Integer
        '
        Dim i As Integer
        Try
            i = 0
            '
            For Each ThisAccount In Collection
                ' Sample accounts are left out, so a site with only samples reports 0; the result
                ' is also 0 when an error occurs.
                If Not ThisAccount.Sample Then
                    i = i + ThisAccount.Triggers.Count
                End If
            Next
            TotalTriggers = i
        Catch
            SystemError("colAccounts.TotalTriggers", "")
        End Try
        '
    End Function
    '
    Public Function FindAccountForEmail(ByVal ToAddress As String) As clsAccount
        '
        Dim PartDomain As Integer
        Dim j As Integer
        Dim DomainTo() As String
        Dim DomainAlias() As String
        Dim ToString As String
        Dim ThisAccount As clsAccount
        '
        Try
            ' Both the address and the patterns built below are lower-cased, so the Like match
            ' does not depend on letter case.
            ToAddress = ToAddress.ToLower.Trim
            FindAccountForEmail = Nothing
            For Each ThisAccount In Collection
                ' Only enabled accounts that act as mail servers are considered, and the first
                ' match in collection order wins.
                If ThisAccount.MailServer And ThisAccount.Enabled Then
                    DomainTo = Split(ThisAccount.MailServerDomain.ToLower, ";")
                    DomainAlias = Split(ThisAccount.MailServerAliases.ToLower, ";")
                    For PartDomain = 0 To UBound(DomainTo)
                        If DomainTo(PartDomain).Length > 0 Then
                            For j = 0 To UBound(DomainAlias)
                                If DomainAlias(j).Length > 0 Then
                                    ToString = DomainAlias(j) & "@" & DomainTo(PartDomain)
                                    If ToAddress Like ToString Then
                                        FindAccountForEmail = ThisAccount
                                        Exit Function
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Catch
            SystemError("colAccounts.FindAccountForEmail", "")
            FindAccountForEmail = Nothing
        End Try
    End Function
    '
    Public Function FindAccountForDropBoxEmail(ByVal ToAddress As String) As clsAccount
        '
        Dim DomainTo() As String
        Dim k As Integer
        Dim ThisAccount As clsAccount

        '
        Try
            ' The address is lower-cased but, unlike in FindAccountForEmail, it is not trimmed.
            ToAddress = ToAddress.ToLower
            FindAccountForDropBoxEmail = Nothing
            For Each ThisAccount In Collection
                If ThisAccount.Enabled And ThisAccount.Dropbox Then
                    If ThisAccount.DropBoxToAddress.Length > 0 Then
                        ' DropBoxToAddress holds semicolon-separated Like patterns, each
                        ' lower-cased before matching; the first enabled drop-box account with a
                        ' matching pattern is returned.
                        DomainTo = Split(ThisAccount.DropBoxToAddress, ";")
                        For k = 0 To UBound(DomainTo)
                            If DomainTo(k).Length > 0 Then
                                If ToAddress Like LCase(DomainTo(k)) Then
                                    FindAccountForDropBoxEmail = ThisAccount
                                    Exit Function
                                End If
                            End If
                        Next
                    End If
                    '
                End If
            Next
        Catch
            SystemError("colAccounts.FindAccountForDropBoxEmail", "")
            FindAccountForDropBoxEmail = Nothing
        End Try
    End Function
    '
    ' - Find account for TriggerFolderID
    '
    Public Function FindAccountIDForFolderID(ByVal FolderID As String) As String
        Dim ThisAccount As clsAccount
        Dim trg As clsAccountTrigger
        Try
            FindAccountIDForFolderID = ""
            For Each ThisAccount In Collection
                For Each trg In ThisAccount.Triggers
                    ' FolderID is compared as given, without trimming; the result is the AccountID
                    ' of the first account with a trigger that saves to that folder, or "" if
                    ' there is none.
                    If trg.SaveToFolderID = FolderID Then
                        FindAccountIDForFolderID = ThisAccount.AccountID
                        Exit Function
                    End If
                Next
            Next
        Catch
            SystemError("colAccounts.FindAccountIDForFolderID", "")
            FindAccountIDForFolderID = ""
        End Try
    End Function
    '
    Public Function FindOutboxID() As String
        Dim ThisAccount As clsAccount
        Try
            FindOutboxID = ""
            For Each ThisAccount In Collection
                ' The first account flagged as the outbox wins; "" means no account is flagged.
                If ThisAccount.Outbox Then
                    FindOutboxID = ThisAccount.AccountID
                    Exit Function
                End If
            Next
        Catch
            SystemError("colAccounts.FindOutboxID", "")
            FindOutboxID = ""
        End Try
    End Function
    '
    ' - clear the day totals
    '
    Public Sub ClearDayTotals()
        '
        Dim trg As clsAccountTrigger
        '
        Try
            ' Resets every per-day counter and pause flag on each account and its triggers; an
            ' error on one account ends the loop for all remaining accounts.
            For Each ThisAccount In Collection
                ThisAccount.MessageCount = 0
                ThisAccount.MessageCountOut = 0
                ThisAccount.Errors = 0
                ThisAccount.BytesReceived = 0
                ThisAccount.PausedForDay = False
                ThisAccount.PausedForDayOut = False
                ThisAccount.ConnectionErrors = 0
                For Each trg In ThisAccount.Triggers
                    trg.MessageCount = 0
                    trg.ErrorCount = 0
                Next
            Next
        Catch
            SystemError("colAccounts.ClearDayTotals", "")
        End Try

    End Sub
    '
    ' - Find Total Messages Processed by all accounts from triggers
    '
    Function MessagesProcessed() As Integer
        ' Set before the Try so that an Integer overflow in the sum returns 0 after it has been
        ' logged.
        MessagesProcessed = 0
        Dim i As Integer
        '
        Try
            i = 0
            For Each ThisAccount In Collection
                i = i + ThisAccount.MessageCount
            Next
            MessagesProcessed = i
        Catch
            SystemError("colAccounts.MessagesProcessed", "")
        End Try

    End Function
    '
    ' - Find Total Messages Sent by all accounts  
    '
    Function MessagesSent() As Integer
        ' Follows the same pattern as MessagesProcessed, but sums the outgoing counts.
        MessagesSent = 0
        '
        Dim i As Integer
        '
        Try
            i = 0
            For Each ThisAccount In Collection
                i = i + ThisAccount.MessageCountOut
            Next
            MessagesSent = i
        Catch
            SystemError("colAccounts.MessagesSent", "")
        End Try

    End Function
    '
    ' - Find Total Bytes Processed by all accounts 
    '
    Function BytesProcessed() As Long
        '
        Dim l As Long
        l = 0
        ' Resume Next means an account whose BytesReceived cannot be read or added is skipped, so
        ' the total can cover only some accounts and no error is logged.
        On Error Resume Next
        For Each ThisAccount In Collection
            l = l + ThisAccount.BytesReceived
        Next
        BytesProcessed = l
        '
    End Function
    '
    ' - Check if incoming mail for Domain is one of our accepted mail domains
    '
    Function AcceptedDomain(ByVal Domain As String) As Boolean
        '
        Dim j As Int16
        Dim DomainArray() As String
        Dim ThisAccount As clsAccount
        '
        Try
            ' Unlike FindAccountForEmail, this is an exact match against each listed domain, with
            ' no wildcards and no alias part. Example: "Mail.Example.COM " becomes
            ' "mail.example.com" and matches the domain list "example.org;mail.example.com".
            Domain = Domain.ToLower.Trim
            For Each ThisAccount In Collection
                If ThisAccount.MailServer And ThisAccount.Enabled Then
                    DomainArray = Split(ThisAccount.MailServerDomain.ToLower, ";")
                    For j = 0 To UBound(DomainArray)
                        If Domain = DomainArray(j) Then
                            AcceptedDomain = True
                            Exit Function
                        End If
                    Next
                End If
            Next
        Catch
            SystemError("colAccounts.AcceptedDomain", "")
        End Try
    End Function
    '
    ' - Does site have any sample accounts
    '
    Function HasSamples() As Boolean
        '
        Dim ThisAccount As clsAccount
        Try
            For Each ThisAccount In Collection
                ' The result is False when no sample exists or an error occurs, because it is only
                ' ever set to True.
                If ThisAccount.Sample Then
                    HasSamples = True
                    Exit Function
                End If
            Next
        Catch
            SystemError("colAccounts.HasSamples", "")
        End Try
    End Function
    '
    ' - Does any account have pending logs for clients
    '
    Function HasPendingLogsForClients() As Boolean
        '
        Dim ThisAccount As clsAccount
        Try
            For Each ThisAccount In Collection
                ' Returns True at the first account that reports pending client logs, and False
                ' otherwise or on error.
                If ThisAccount.HasPendingLogsForClients() Then
                    HasPendingLogsForClients = True
                    Exit Function
                End If
            Next
        Catch
            SystemError("colAccounts.HasPendingLogsForClients", "")
        End Try
    End Function
    '
End Class
