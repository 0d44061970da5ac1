''' <summary>
''' This class handles everything to do with an account
''' </summary>
''' <remarks></remarks>
Public Class clsAccount

    ''' <summary>
    ''' Also used as the root element name written and read by the XML property.
    ''' </summary>
    Public ClassName As String = "Account"

    Public AccountID As String  'The uniqure ID of this account.  Set automatically when account created
    Public OrganizationID As String  'ID of the organization details.  Used to limit visibility of accounts 
    Public AccountAddress As String  'The main email address (which as is a valid email address and does not need to be set)
    Public Name As String  'The name of this account
    Public Details As String  'Details of this account
    Public CreatedDate As Date  'The date that this account was created
    Public GroupName As String  'The group name of this account which is used when presenting the list of triggers on the Bridge Trigger Management tab
    Public ViewType As Short  'The type of view to display on the Bridge.  Note this is allowed to be xml, json or html.  No other formats are supported
    Public Sample As Boolean  'Is this a sample account?  It will be visible for all users to see
    Public StoreFull As Boolean  'Should Email2DB storre the full original message details (in Email and MSG types can can be reformed so as to save original source)?
    Public Archive As Boolean  'Should this account be archived if using archives?
    Public ArchiveDays As Short  'Maximum number of days to archive for if archives being used?
    Public UnzipAttachments As Boolean  'Unzip any zip attachments?
    Public AppendText As Boolean  'Add all textual attachements (txt, csv, xml, etc) to the message body?
    Public EdgeServer As String 'Edge Bridge Server Connection code, used if server is behind a firewall
    Public GotList As Boolean  'Had initial trigger name and status list to set buttons
    Public TriggerNameList As String  'The list of trigger names
    Public MarkAsReadType As Short  'What should we do with messages after we have processed them?  0=Mark as Read, 1=File in "Deal with" folder, Mark as read, 2=Leave unchanged
    Public CheckEveryMins As Short  'Check this account every x minutes
    Public Schedule As String 'The schedule for this trigger.  See clsAction.INSchedule() for more information.  Format is 0 followed by number in minutes, 1 followed by list of times or N for never "13:08"
    Public AutoRun As Boolean
    Public AutoRunMessageMime As String
    Public LastChecked As Date  'The date/time that the account was last checked.  Set internally.  Use to determine if it is due for checking
    Public MustCheckNow As Boolean  'This forces the system to check the account now, regardless of last checked time.  If this is used then after it has been processed the system sets this back to false
    Public Enabled As Boolean  'Is this account Enabled?  If set to False, it will not be checked regardless of all other values
    Public AutoPause As Boolean  'Do we pause this account automatically if the trial users allocated message volumes are exceeded?
    Public Outbox As Boolean  'Is this account for outbound email, or inbound email?
    Public MaxMessagesPerRun As Integer 'What is the most messages that we can process in a single run?  Guards against runaway processes
    Public NeedsReLoading As Boolean  'Usually false, but set to true if account needs to reload (added and enabled by anotherser service).

    'Specific platform details (email, files, web pages, etc)
    Public SMTPServer As Boolean  'Accept mail via a mail server (POP3, IMAP, EWS, (MX))
    Public ServerIP As String  'The name/IP address of the POP3 Server.  If MailServerDomain is entered for "MX Record" then this is ignored
    Public ServerPort As Short  'The port at which the mail server accepts POP3/IMAP Connections.  If MailServerDomain is entered for "MX Record" then this is ignored
    Public ServerAccount As String  'The username for the POP3 server.  Also used as the email address when communicating by SMTP
    Public ServerPassword As String  'The password for this account
    Public ServerLastEmail As Date  'When processing POP3, this records the date of the last successfully processed message
    Public ServerLeaveMessageOn As Boolean  'Should email be left on the SMTP server? Gets messy if several accounts using it
    Public ServerDeleteAll As Boolean  'Delete ALL message on the server regardless of author.  Use with caution
    Public ServerSSL As Boolean  'Should we use SSL on this account?
    Public ServerLastMessageNoChecked As Integer 'Seems IMAP is sometime slow to update!  Need to store the last number processed so we don't process this more than once in a run

    Public IMAP As Boolean  'Use IMAP settings to collect email
    Public IMAPServer As String  'The name/IP address of the IMAP Server.  If MailServerDomain is entered for "MX Record" then this is ignored
    Public IMAPPort As Short  'The port at which the mail server accepts IMAP Connections.  If MailServerDomain is entered for "MX Record" then this is ignored
    Public IMAPAccount As String  'The username for the IMAP server.  Also used as the email address when communicating by SMTP
    Public IMAPPassword As String  'The password for this account
    Public IMAPFolder As String
    Public IMAPMove As Boolean
    Public IMAPMoveToFolder As String
    Public IMAPLastEmail As Date  'When processing IMAP, this records the date of the last successfully processed message
    Public IMAPLeaveMessageOn As Boolean  'Should email be left on the IMAP server? Must be true
    Public IMAPDeleteAll As Boolean  'Delete ALL message on the server regardless of author.  Use with caution
    Public IMAPMarkAsRead As Boolean  'Force emails accessed to be marked as read as part of the "peek" command
    Public IMAPSSL As Boolean  'Should we use SSL on this account?
    Public IMAPVersion As Short  '1=This is using uidl, 2=This is using uiddate format
    Public IMAPServerIDs As Boolean  'Is the IMAP server using UIDL or UIDDATE to process emails?

    Public EWS As Boolean  'Use Exchange Web Services (Exchange 2007 and above)
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String
    Public EWSOtherMailbox As String  'If this is a different mailbox from the username, enter email here.  Then the username entered will be used for impersonation
    Public EWSFolders As String
    Public EWSMove As Boolean
    Public EWSMoveToFolder As String  'New item moved here if EWSMove is true
    Public EWSDeleteProcessed As Boolean  'Delete the items that have been processed
    Public EWSDeleteAll As Boolean  'Delete ALL emails that we find.  Don't care what author was
    Public EWSLastEmail As Date  'Date of last email processed

    Public FilePickUp As Boolean  'Picking files up from a specific folder?
    Public FilePickupFolder As String
    Public FilePickUpMask As String
    Public FilePickupDontDelete As Boolean

    Public CSVPickUp As Boolean  'Processing .csv files from the pickup folder?
    Public CSVPickupFolder As String
    Public CSVPickupMask As String
    Public CSVPickupDelete As Boolean
    Public CSVPickupWorkSheet As String
    Public CSVPickupHeaderRow As Integer
    Public CSVPickupLastStatus As String
    Public CSVPickupNoHeader As Boolean

    Public MailServer As Boolean  'Receive email from a mail server
    Public MailServerDomain As String
    Public MailServerAliases As String
    Public MailServerUserName As String
    Public MailServerPassword As String
    Public MailServerPOP3 As Boolean  'Use POP3 / transmit messages to help check the account

    Public DBPull As Boolean  'Get messages from a database.  The messages in the database will represent a SMTP or other message and the parameters will also be held in those fields
    Public DBConnection As String  'The ODBC/Database connection to the database
    Public DBSQL As String  'The SQL to retrieve the field
    Public DBUIDField As String  'A unique identification field to ensure we can update our reference
    Public DBMSGBody As Boolean  'TRUE = The item field is the raw MIME message body.  FALSE = The item field is the text message body only
    Public DBMSGField As String  'If MIME, then this is mandatory, otherwise it is the textual field containing the messages body.  The rest of the fields are assumed to be custom assignable in the Email2DB message
    Public DBDelete As Boolean  'Delete query which can physically delete a record, or perform an update to flag it as deleted
    Public DBUpdateField As String  'The field that we can update to say we have processed it (if DBDelete is false)
    Public DBUpdateValue As String  'The field that we update with the value after we have processed it (if DBDelete is false)
    Public DBFieldHelper As String

    Public HTTP As Boolean  'Process/test an account that is made up from the contents of a web page
    Public HTTPUrl As String
    Public HTTPFollow As Boolean
    Public HTTPUser As String
    Public HTTPPass As String
    Public HTTPLogin As Short
    Public HTTPLastMessage As Date
    Public HTTPLastContent As String
    Public HTTPClean As Boolean
    Public HTTPFail As Boolean

    Public RSS As Boolean
    Public RSSUrl As String
    Public RSSLastMessage As Date
    Public RSSAtom As Boolean
    Public RSSAddHeaders As Boolean

    Public Dropbox As Boolean  'Processing files that have been dropped from the dropbox?
    Public DropBoxToAddress As String  'Use this address in outgoing emails
    Public DropBoxSubject As String

    Public TwitterFeed As Boolean
    Public TwitterSettings As clsActionTwitter

    Public Errors As Integer  'Number of error that have happened whilst processing this account.  He set to -1 when account has finised presessing and the value is no longer needed
    Public MessageCount As Integer  'No of message backed up for this account

    Public MessageCountOut As Integer  'No of message can be sent out
    Public BytesReceived As Decimal
    Public PausedForDay As Boolean  'Has an account been paused automatically because it has reached its limit on message totals.  Only used for trial accounts

    Public PausedForDayOut As Boolean  'Has an outbound account been paused automatically because it has reached its limit on message totals.  Only used for trial accounts

    Public ConnectionErrors As Short

    Public RemoteTriggersLoaded As Boolean

    Public XMLIncludeTriggers As Boolean

    Public Triggers As colTriggers

    ''' <summary>
    ''' Cache for DocumentRoot, filled on first read.
    ''' </summary>
    Private strDocumentRoot As String
    ''' <summary>
    ''' Cache for GlobalVarList, emptied by the XML setter.
    ''' </summary>
    Private strGlobalVariablesList As String = ""

    Private strPendingLogLines As String = ""

    Public Function Load() As Boolean
        '*** Server side only function
        Return Core.Server.GetAccount(Me)
    End Function

    '*** Server side only function
    Public Function Save() As Boolean
        Return Core.Server.PutAccount(Me)
    End Function

    '*** Server and client side function
    Public Function EnableOnServer() As Boolean
        If Core.Server.HTTPGet("enableaccount.xml?accountid=" & Me.AccountID) Then
            Enabled = True
            Return True
        Else
            Return False
        End If
    End Function

    '*** Server and client side function
    Public Function DisableOnServer() As Boolean
        ' Enabled is cleared locally only after the server accepted the request, so a failed call
        ' leaves the account as it was.
        If Core.Server.HTTPGet("disableaccount.xml?accountid=" & Me.AccountID) Then
            Enabled = False
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Moves the IMAP, POP3 and RSS last-message markers back to the earliest ReceivedAfter among
    ''' enabled triggers, never later than today. Markers already earlier are left alone.
    ''' </summary>
    Public Sub ReceivedAfterReset()
        Try
            Dim LastT As Date
            For Each Trig As clsAccountTrigger In Triggers
                ' LastT restarts at today for each trigger, so a ReceivedAfter in the future is
                ' ignored and today is used instead.
                LastT = Today
                If Trig.Enabled Then
                    If Trig.ReceivedAfter < LastT Then LastT = Trig.ReceivedAfter
                    ' ReceivedAfter values before 1980, such as an unset Date, are replaced with 1
                    ' Jan 1990.
                    If Year(LastT) < 1980 Then LastT = DateSerial(1990, 1, 1)
                    ' A trigger is flagged only when it actually moved a marker. Once an earlier
                    ' trigger has pulled a marker further back, later triggers with later dates
                    ' are not flagged for it.
                    If Me.IMAP Then
                        If IMAPLastEmail > LastT Then
                            Trig.ReceivedAfterReset = True
                            IMAPLastEmail = LastT
                        End If
                    End If
                    If SMTPServer Then
                        If ServerLastEmail > LastT Then
                            ServerLastEmail = LastT
                            ServerLastMessageNoChecked = 0
                            Trig.ReceivedAfterReset = True
                        End If
                    End If
                    If Me.RSS Then
                        If RSSLastMessage > LastT Then
                            RSSLastMessage = LastT
                            Trig.ReceivedAfterReset = True
                        End If
                    End If
                End If
            Next
        Catch
            SystemError("clsAccount.ReceivedAfterReset", "")
        End Try
    End Sub

    '*** Add a log line to send to the client if required
    Public Sub AddToPendlogsToSendToClient(ByVal LogLine As String)
        On Error Resume Next
        ' The buffer is capped at 512,000 characters. Once over, new lines are dropped until
        ' GetPendingLogsForClients empties it, and the last line accepted can take it past the
        ' cap. Lines are joined exactly as given, so callers supply their own line breaks.
        If strPendingLogLines.Length < 512000 Then
            strPendingLogLines &= LogLine
        End If
    End Sub

    Public Function HasPendingLogsForClients() As Boolean
        On Error Resume Next
        If strPendingLogLines.Length > 0 Then Return True
        Return False
    End Function

    Public Function GetPendingLogsForClients() As String
        On Error Resume Next
        ' Returns everything queued and empties the buffer, so each line is handed out only once.
        Dim tmpR As String = strPendingLogLines
        strPendingLogLines = ""
        Return tmpR
    End Function

    Public Function UserAccess(ByRef ThisUser As clsUser) As Boolean
        On Error Resume Next
        ' Access is granted to the account's own organization, to admins, when the account has no
        ' organization, and for sample accounts. A Nothing user gets the default False.
        If ThisUser IsNot Nothing Then
            If ThisUser.OrganizationID = Me.OrganizationID Then Return True
            If ThisUser.Admin Then Return True
            If Me.OrganizationID.Trim.Length = 0 Then Return True
            If Sample Then Return True
            Return False
        Else
        End If
    End Function

    Public ReadOnly Property Fullname() As String
        Get
            ' The organization name is added only when more than one organization exists.
            If Core.Organizations.Count > 1 Then
                Return Name & " (" & Core.Organizations(OrganizationID).Name & ")"
            Else
                Return Name
            End If
        End Get
    End Property

    Public ReadOnly Property SourceDescription() As String
        Get
            Dim tmpR As String = ""
            ' Each later check overwrites the earlier result, so when several source flags are set
            ' the last one listed wins, with CSV pickup highest. POP3 is chosen by a non-empty
            ' ServerAccount, not by SMTPServer. With no source set the result is "".
            If ServerAccount.Length > 0 Then tmpR = "Email POP3: " & ServerIP
            If IMAP Then tmpR = "Email IMAP: " & IMAPServer
            If HTTP Then tmpR = "Web Page: " & HTTPUrl
            If RSS Then tmpR = "RSS/Atom Feed: " & RSSUrl
            If DBPull Then tmpR = "Database Pull: " & DBConnection
            If FilePickUp Then tmpR = "File Pickup: " & FilePickupFolder
            If MailServer Then tmpR = "Direct Receive: " & MailServerDomain
            If EWS Then tmpR = "Email Exchange: " & EWSUrl
            If TwitterFeed Then
                If TwitterSettings IsNot Nothing Then
                    tmpR = "Twitter Feed: " & TwitterSettings.ScreenName
                End If
            End If
            If CSVPickUp Then tmpR = "CSV/Excel File: " & CSVPickupFolder

            Return tmpR
        End Get
    End Property

    Public ReadOnly Property DocumentRoot() As String
        Get
            On Error Resume Next
            ' Built once and cached for the life of this object, and the folder is created by
            ' CheckDir on that first use. Later changes to OrganizationID or the organization name
            ' do not change the path.
            If strDocumentRoot.Length = 0 Then
                strDocumentRoot = Core.DDFPath & Core.PrepareFileName(Core.Organizations(OrganizationID).Name, "", False)
                Core.CheckDir(strDocumentRoot)
            End If
            Return strDocumentRoot
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim i As Integer = 0
                Dim tmpX As New clsXML()
                ' Element names here must match those read by the setter, spelling included, such
                ' as "FilePickUpFolder", "OutBox", "DropBox" and "CSVPickup". Renaming one on
                ' either side stops stored XML from loading that field.
                tmpX.XMLSectionStart(ClassName)
                tmpX.Append(AccountID, "AccountID")
                tmpX.Append(OrganizationID, "OrganizationID")
                tmpX.Append(AccountAddress, "AccountAddress")
                tmpX.Append(CheckEveryMins, "CheckEveryMins")
                tmpX.Append(CreatedDate, "CreatedDate")
                tmpX.Append(ViewType, "ViewType")
                tmpX.Append(Details, "Details")
                tmpX.Append(Enabled, "Enabled")
                tmpX.Append(AutoPause, "AutoPause")
                tmpX.Append(GroupName, "GroupName")
                tmpX.Append(FilePickUp, "FilePickUp")
                tmpX.Append(FilePickupFolder, "FilePickUpFolder")
                tmpX.Append(FilePickUpMask, "FilePickUpMask")
                tmpX.Append(IMAP, "IMAP")
                tmpX.Append(IMAPAccount, "IMAPAccount")
                tmpX.Append(IMAPDeleteAll, "IMAPDeleteAll")
                tmpX.Append(IMAPFolder, "IMAPFolder")
                tmpX.Append(IMAPLastEmail, "IMAPLastEmail")
                tmpX.Append(IMAPLeaveMessageOn, "IMAPLeaveMessageOn")
                tmpX.Append(IMAPMarkAsRead, "IMAPMarkAsRead")
                tmpX.Append(IMAPMove, "IMAPMove")
                tmpX.Append(IMAPMoveToFolder, "IMAPMoveToFolder")
                ' Password fields go through AppendPassword, and the setter reads exactly these
                ' with the fourth Extract argument True. Keep the two lists in step.
                tmpX.AppendPassword(IMAPPassword, "IMAPPassword")
                tmpX.Append(IMAPPort, "IMAPPort")
                tmpX.Append(IMAPServer, "IMAPServer")
                tmpX.Append(IMAPSSL, "IMAPSSL")
                tmpX.Append(IMAPServerIDs, "IMAPServerIDs")
                tmpX.Append(LastChecked, "LastChecked")
                tmpX.Append(Name, "Name")
                tmpX.Append(Outbox, "OutBox")
                tmpX.Append(Sample, "Sample")
                tmpX.Append(ServerAccount, "ServerAccount")
                tmpX.Append(ServerDeleteAll, "ServerDeleteAll")
                tmpX.Append(ServerIP, "ServerIP")
                tmpX.Append(ServerLastEmail, "ServerLastEmail")
                tmpX.Append(ServerLeaveMessageOn, "ServerLeaveMessageOn")
                tmpX.AppendPassword(ServerPassword, "ServerPassword")
                tmpX.Append(ServerPort, "ServerPort")
                tmpX.Append(ServerSSL, "ServerSSL")
                tmpX.Append(SMTPServer, "SMTPServer")
                tmpX.Append(StoreFull, "StoreFull")
                tmpX.Append(MailServer, "MailServer")
                tmpX.Append(MailServerAliases, "MailServerAliases")
                tmpX.Append(MailServerDomain, "MailServerDomain")
                tmpX.AppendPassword(MailServerPassword, "MailServerPassword")
                tmpX.Append(MailServerUserName, "MailServerUserName")
                tmpX.Append(MailServerPOP3, "MailServerPOP3")
                tmpX.Append(DBConnection, "DBConnection")
                tmpX.Append(DBDelete, "DBDelete")
                tmpX.Append(DBMSGBody, "DBMSGBody")
                tmpX.Append(DBMSGField, "DBMSGField")
                tmpX.Append(DBPull, "DBPull")
                tmpX.Append(DBSQL, "DBSQL")
                tmpX.Append(DBUIDField, "DBUIDField")
                tmpX.Append(DBUpdateField, "DBUpdateField")
                tmpX.Append(DBUpdateValue, "DBUpdateValue")
                tmpX.Append(RSS, "RSS")
                tmpX.Append(RSSUrl, "RSSUrl")
                tmpX.Append(RSSLastMessage, "RSSLastMessage")
                tmpX.Append(RSSAtom, "RSSAtom")
                tmpX.Append(RSSAddHeaders, "RSSAddHeaders")
                tmpX.Append(HTTP, "HTTP")
                tmpX.Append(HTTPUrl, "HTTPUrl")
                tmpX.Append(HTTPFollow, "HTTPFollow")
                tmpX.Append(HTTPLogin, "HTTPLogin")
                tmpX.AppendPassword(HTTPPass, "HTTPPass")
                tmpX.Append(HTTPUser, "HTTPUser")
                tmpX.Append(HTTPClean, "HTTPClean")
                tmpX.Append(HTTPFail, "HTTPFail")
                tmpX.Append(EWS, "EWS")
                tmpX.Append(EWSUrl, "EWSUrl")
                tmpX.Append(EWSUsername, "EWSUsername")
                tmpX.AppendPassword(EWSPassword, "EWSPassword")
                ' EWSFolders is written as nested XML and read back with the third Extract
                ' argument True.
                tmpX.AppendXML(EWSFolders, "EWSFolders")
                tmpX.Append(EWSMove, "EWSMove")
                tmpX.Append(EWSMoveToFolder, "EWSMoveToFolder")
                tmpX.Append(EWSDeleteProcessed, "EWSDeleteProcessed")
                tmpX.Append(EWSDeleteAll, "EWSDeleteAll")
                tmpX.Append(EWSLastEmail, "EWSLastEmail")
                tmpX.Append(EWSOtherMailbox, "EWSOtherMailbox")
                tmpX.Append(Dropbox, "DropBox")
                tmpX.Append(DropBoxToAddress, "DropBoxToAddress")
                tmpX.Append(DropBoxSubject, "DropBoxSubject")
                tmpX.Append(UnzipAttachments, "UnzipAttachments")
                tmpX.Append(AppendText, "AppendText")
                tmpX.Append(Schedule, "Schedule")
                tmpX.Append(MaxMessagesPerRun, "MaxMessagesPerRun")
                tmpX.Append(EdgeServer, "EdgeServer")
                tmpX.Append(Archive, "Archive")
                tmpX.Append(ArchiveDays, "ArchiveDays")
                tmpX.Append(MarkAsReadType, "MarkAsReadType")
                tmpX.Append(AutoRun, "AutoRun")
                tmpX.Append(AutoRunMessageMime, "AutoRunMessageMime")
                tmpX.Append(CSVPickUp, "CSVPickup")
                tmpX.Append(CSVPickupFolder, "CSVPickupFolder")
                tmpX.Append(CSVPickupMask, "CSVPickupMask")
                tmpX.Append(CSVPickupDelete, "CSVPickupDelete")
                tmpX.Append(CSVPickupWorkSheet, "CSVPickupWorkSheet")
                tmpX.Append(CSVPickupHeaderRow, "CSVPickupHeaderRow")
                tmpX.Append(CSVPickupLastStatus, "CSVPickupLastStatus")
                tmpX.Append(CSVPickupNoHeader, "CSVPickupNoHeader")
                tmpX.Append(TwitterFeed, "TwitterFeed")
                If TwitterFeed Then
                    If TwitterSettings IsNot Nothing Then
                        tmpX.AppendXML((TwitterSettings.XML), "TwitterSettings")
                    End If
                End If
                ' TriggersCount is always written. The Triggers block itself is written only when
                ' XMLIncludeTriggers is set.
                tmpX.Append(Triggers.Count, "TriggersCount")
                If XMLIncludeTriggers Then
                    tmpX.XMLSectionStart("Triggers")
                    For Each trigg As clsAccountTrigger In Triggers
                        tmpX.AppendXML((trigg.XML), "")
                    Next
                    tmpX.XMLSectionEnd("Triggers")
                End If
                tmpX.XMLSectionEnd(ClassName)
                Return tmpX.GetXML
            Catch
                SystemError("clsAccount.getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                Dim tmpX As New clsXML
                Dim strT As String = ""
                Dim TriggersXML As String = ""
                tmpX.XML = value
                ' ExtractUntil is set to the first nested block present: TwitterSettings when it
                ' occurs, otherwise Triggers. All the flat fields below are read under that limit.
                If InStr(1, value, "<TwitterSettings>") > 0 Then
                    tmpX.ExtractUntil = "TwitterSettings"
                Else
                    tmpX.ExtractUntil = "Triggers"
                End If
                tmpX.Extract(AccountID, "AccountID", False, False)
                tmpX.Extract(OrganizationID, "OrganizationID", False, False)
                tmpX.Extract(AccountAddress, "AccountAddress", False, False)
                tmpX.Extract(CheckEveryMins, "CheckEveryMins", False, False)
                tmpX.Extract(CreatedDate, "CreatedDate", False, False)
                tmpX.Extract(ViewType, "ViewType", False, False)
                tmpX.Extract(Details, "Details", False, False)
                tmpX.Extract(Enabled, "Enabled", False, False)
                tmpX.Extract(AutoPause, "AutoPause", False, False)
                tmpX.Extract(GroupName, "GroupName", False, False)
                tmpX.Extract(FilePickUp, "FilePickUp", False, False)
                tmpX.Extract(FilePickupFolder, "FilePickUpFolder", False, False)
                tmpX.Extract(FilePickUpMask, "FilePickUpMask", False, False)
                tmpX.Extract(IMAP, "IMAP", False, False)
                tmpX.Extract(IMAPAccount, "IMAPAccount", False, False)
                tmpX.Extract(IMAPDeleteAll, "IMAPDeleteAll", False, False)
                tmpX.Extract(IMAPFolder, "IMAPFolder", False, False)
                tmpX.Extract(IMAPLastEmail, "IMAPLastEmail", False, False)
                tmpX.Extract(IMAPLeaveMessageOn, "IMAPLeaveMessageOn", False, False)
                tmpX.Extract(IMAPMarkAsRead, "IMAPMarkAsRead", False, False)
                tmpX.Extract(IMAPMove, "IMAPMove", False, False)
                tmpX.Extract(IMAPMoveToFolder, "IMAPMoveToFolder", False, False)
                tmpX.Extract(IMAPPassword, "IMAPPassword", False, True)
                tmpX.Extract(IMAPPort, "IMAPPort", False, False)
                tmpX.Extract(IMAPServer, "IMAPServer", False, False)
                tmpX.Extract(IMAPSSL, "IMAPSSL", False, False)
                tmpX.Extract(IMAPServerIDs, "IMAPServerIDs", False, False)
                tmpX.Extract(LastChecked, "LastChecked", False, False)
                tmpX.Extract(Name, "Name", False, False)
                tmpX.Extract(Outbox, "OutBox", False, False)
                tmpX.Extract(Sample, "Sample", False, False)
                tmpX.Extract(ServerAccount, "ServerAccount", False, False)
                tmpX.Extract(ServerDeleteAll, "ServerDeleteAll", False, False)
                tmpX.Extract(ServerIP, "ServerIP", False, False)
                tmpX.Extract(ServerLastEmail, "ServerLastEmail", False, False)
                tmpX.Extract(ServerLeaveMessageOn, "ServerLeaveMessageOn", False, False)
                tmpX.Extract(ServerPassword, "ServerPassword", False, True)
                tmpX.Extract(ServerPort, "ServerPort", False, False)
                tmpX.Extract(ServerSSL, "ServerSSL", False, False)
                tmpX.Extract(SMTPServer, "SMTPServer", False, False)
                tmpX.Extract(StoreFull, "StoreFull", False, False)
                tmpX.Extract(MailServer, "MailServer", False, False)
                tmpX.Extract(MailServerAliases, "MailServerAliases", False, False)
                tmpX.Extract(MailServerDomain, "MailServerDomain", False, False)
                tmpX.Extract(MailServerPassword, "MailServerPassword", False, True)
                tmpX.Extract(MailServerUserName, "MailServerUserName", False, False)
                tmpX.Extract(MailServerPOP3, "MailServerPOP3", False, False)
                tmpX.Extract(DBConnection, "DBConnection", False, False)
                tmpX.Extract(DBDelete, "DBDelete", False, False)
                tmpX.Extract(DBMSGBody, "DBMSGBody", False, False)
                tmpX.Extract(DBMSGField, "DBMSGField", False, False)
                tmpX.Extract(DBPull, "DBPull", False, False)
                tmpX.Extract(DBSQL, "DBSQL", False, False)
                tmpX.Extract(DBUIDField, "DBUIDField", False, False)
                tmpX.Extract(DBUpdateField, "DBUpdateField", False, False)
                tmpX.Extract(DBUpdateValue, "DBUpdateValue", False, False)
                tmpX.Extract(RSS, "RSS", False, False)
                tmpX.Extract(RSSUrl, "RSSUrl", False, False)
                tmpX.Extract(RSSLastMessage, "RSSLastMessage", False, False)
                tmpX.Extract(RSSAtom, "RSSAtom", False, False)
                tmpX.Extract(RSSAddHeaders, "RSSAddHeaders", False, False)
                tmpX.Extract(HTTP, "HTTP", False, False)
                tmpX.Extract(HTTPUrl, "HTTPUrl", False, False)
                tmpX.Extract(HTTPFollow, "HTTPFollow", False, False)
                tmpX.Extract(HTTPLogin, "HTTPLogin", False, False)
                tmpX.Extract(HTTPPass, "HTTPPass", False, True)
                tmpX.Extract(HTTPUser, "HTTPUser", False, False)
                tmpX.Extract(HTTPClean, "HTTPClean", False, False)
                tmpX.Extract(HTTPFail, "HTTPFail", False, False)
                tmpX.Extract(EWS, "EWS", False, False)
                tmpX.Extract(EWSUrl, "EWSUrl", False, False)
                tmpX.Extract(EWSUsername, "EWSUsername", False, False)
                tmpX.Extract(EWSPassword, "EWSPassword", False, True)
                tmpX.Extract(EWSFolders, "EWSFolders", True, False)
                tmpX.Extract(EWSMove, "EWSMove", False, False)
                tmpX.Extract(EWSMoveToFolder, "EWSMoveToFolder", False, False)
                tmpX.Extract(EWSDeleteProcessed, "EWSDeleteProcessed", False, False)
                tmpX.Extract(EWSDeleteAll, "EWSDeleteAll", False, False)
                tmpX.Extract(EWSLastEmail, "EWSLastEmail", False, False)
                tmpX.Extract(EWSOtherMailbox, "EWSOtherMailbox", False, False)
                tmpX.Extract(Dropbox, "DropBox", False, False)
                tmpX.Extract(DropBoxToAddress, "DropBoxToAddress", False, False)
                tmpX.Extract(DropBoxSubject, "DropBoxSubject", False, False)
                tmpX.Extract(UnzipAttachments, "UnzipAttachments", False, False)
                tmpX.Extract(AppendText, "AppendText", False, False)
                tmpX.Extract(Schedule, "Schedule", False, False)
                tmpX.Extract(MaxMessagesPerRun, "MaxMessagesPerRun", False, False)
                tmpX.Extract(EdgeServer, "EdgeServer", False, False)
                tmpX.Extract(Archive, "Archive", False, False)
                tmpX.Extract(ArchiveDays, "ArchiveDays", False, False)
                tmpX.Extract(MarkAsReadType, "MarkAsReadType", False, False)
                tmpX.Extract(AutoRun, "AutoRun", False, False)
                tmpX.Extract(AutoRunMessageMime, "AutoRunMessageMime", False, False)
                tmpX.Extract(CSVPickUp, "CSVPickup", False, False)
                tmpX.Extract(CSVPickupFolder, "CSVPickupFolder", False, False)
                tmpX.Extract(CSVPickupMask, "CSVPickupMask", False, False)
                tmpX.Extract(CSVPickupDelete, "CSVPickupDelete", False, False)
                tmpX.Extract(CSVPickupWorkSheet, "CSVPickupWorkSheet", False, False)
                tmpX.Extract(CSVPickupHeaderRow, "CSVPickupHeaderRow", False, False)
                tmpX.Extract(CSVPickupLastStatus, "CSVPickupLastStatus", False, False)
                tmpX.Extract(CSVPickupNoHeader, "CSVPickupNoHeader", False, False)
                tmpX.Extract(TwitterFeed, "TwitterFeed", False, False)
                ' After the flat fields the limit moves to Triggers for the Twitter block, then is
                ' cleared for the Triggers block. New flat fields must be extracted above this
                ' line.
                tmpX.ExtractUntil = "Triggers"
                If TwitterFeed Then
                    TwitterSettings = New clsActionTwitter
                    tmpX.Extract(strT, "TwitterSettings", True, False)
                    TwitterSettings.XML = strT
                End If
                tmpX.ExtractUntil = ""
                tmpX.Extract(TriggersXML, "Triggers", True, False)
                ' An empty or missing Triggers block leaves the current Triggers collection
                ' unchanged.
                If TriggersXML.Length > 0 Then Triggers.XML = TriggersXML
                tmpX.XML = ""

                ' Accounts without a schedule get one built from CheckEveryMins for every day. For
                ' example, 10 gives "010|YYYYYYY".
                If Schedule.Length = 0 Then Schedule = "0" & CheckEveryMins & "|YYYYYYY"

                ' Clears the GlobalVarList cache because the triggers may have been replaced
                ' above.
                strGlobalVariablesList = ""
            Catch
                SystemError("clsAccount.setXML", "")
            End Try
        End Set
    End Property

    Public ReadOnly Property VariableNamesListWithPercents(Optional ByVal ExistingList As String = "") As String
        Get
            Try
                Dim tmpR As String = ""
                Dim strT As String
                For Each Trig As clsAccountTrigger In Triggers
                    ' Each trigger receives ExistingList plus the names gathered so far.
                    strT = Trig.ActionList.VariableNamesListWithPercents(ExistingList & "," & tmpR)
                    If strT.Length > 0 Then
                        If tmpR.Length > 0 Then tmpR = AppendToEndIfCharMissing(tmpR, ",")
                        tmpR &= strT
                    End If
                Next
                ' Result is comma-separated with no trailing comma, and any error gives "".
                Return RemoveEndCharIfPresent(tmpR, ",")
            Catch
                SystemError("clsAccount.VariableNamesListWithPercents", "")
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property GlobalVarList() As String
        Get
            Try
                Dim tmpVariableList As String = ""
                Dim ElementName As String = ""
                Dim ElementList As String = ""
                Dim Trigg As New clsAccountTrigger
                Dim strT As String
                ' The list is cached until the XML setter clears it. An empty result is not kept,
                ' so it is rebuilt on every call.
                If strGlobalVariablesList.Length = 0 Then
                    For Each Trigg In Triggers
                        strT = Trigg.ActionList.VariableNamesList(tmpVariableList)
                        If strT.Length > 0 Then
                            tmpVariableList = AppendToEndIfCharMissing(tmpVariableList, ",")
                            tmpVariableList &= strT
                        End If
                    Next
                    Dim tmpA() As String = Split(tmpVariableList, ",")
                    Dim i As Short
                    For i = 0 To UBound(tmpA)
                        If tmpA(i).Length > 0 Then
                            ElementName = tmpA(i)
                            If Trigg.FieldsToProcess.FieldNoFromName(ElementName) = 0 Then
                                ' Each name is added once, so a name gathered from several
                                ' triggers appears only once. Names that FieldNoFromName finds are
                                ' left out.
                                If Not Core.IsWordInList(ElementList, ElementName) Then
                                    ElementList &= ElementName & ","
                                End If
                            End If
                        End If
                    Next
                    strGlobalVariablesList = RemoveEndCharIfPresent(ElementList, ",")
                End If
                Return strGlobalVariablesList
            Catch
                SystemError("clsAccount.GlobalVarList", "")
                Return ""
            End Try
        End Get
    End Property

    Public Function OrganizationName() As String
        On Error Resume Next
        Return Core.Organizations(Me.OrganizationID).Name
    End Function

    Public Function AnyTriggersActive() As Boolean
        Try
            ' A disabled account returns False without looking at its triggers.
            If Enabled = False Then Exit Function
            ' Triggers is indexed from 1 to Count.
            For i As Integer = 1 To Triggers.Count
                If Triggers(i).Enabled Then
                    If Triggers(i).INSchedule Then
                        Return True
                    End If
                End If
            Next
        Catch
            ' Any error reports the account as having an active trigger.
            SystemError("AnyTriggersActiveForAccount", "")
            Return True
        End Try
    End Function

    Public Function TriggerFromID(ByVal TriggerID As String) As clsAccountTrigger
        Try
            Dim tmpR As clsAccountTrigger = Nothing
            For i As Integer = 1 To Triggers.Count
                ' The first trigger with a matching ID is returned, or Nothing when none matches.
                If Triggers(i).TriggerID = TriggerID Then
                    tmpR = Triggers(i)
                    Exit For
                End If
            Next
            Return tmpR
        Catch
            SystemError("clsAccount.TriggerFromID", "")
            Return Nothing
        End Try
    End Function

    Public Function TriggerNoFromID(ByVal TriggerID As String) As Integer
        Try
            ' Returns the 1-based position, or the default 0 when the ID is not found or an error
            ' occurs.
            For i As Integer = 1 To Triggers.Count
                If Triggers(i).TriggerID = TriggerID Then
                    Return i
                End If
            Next
        Catch
            SystemError("clsAccount.TriggerNoFromID", "")
        End Try
    End Function

    Public Function TriggerNames() As String
        Try
            Dim tmpR As String = ""
            ' When no triggers are loaded, the name list received from the server is returned
            ' instead.
            If Triggers.Count = 0 Then
                Return TriggerNameList  'Got from server as we do not have the full triggers list
            Else
                For Each Trig As clsAccountTrigger In Triggers
                    ' Names are separated by vbLf alone.
                    If tmpR.Length > 0 Then tmpR &= vbLf
                    tmpR &= Trig.Name
                Next
                Return tmpR
            End If
        Catch
            SystemError("clsAccount.TriggerNames", "")
            Return ""
        End Try
    End Function

    Public Sub IncBytesReceived(ByVal MSGSize As Integer)
        On Error Resume Next
        BytesReceived = BytesReceived + MSGSize
    End Sub

    Public Function CheckNow() As Boolean
        Try
            Dim StoredType, Sched As String
            Dim TypeS As Short
            Dim Now1 As Date
            Dim nowHours, NowMinutes, StoredHour, StoredMinute As Short
            Dim DaysOfWeek As String
            Dim DiffMins, DiffSeconds As Integer

            ' MustCheckNow is cleared as soon as it is read, so the forced check happens once,
            ' even on a day switched off or before the interval has passed.
            If MustCheckNow Then
                'This forces the system to check the account now, regardless of last checked time.  If this is used then after it has been processed the system sets this back to false
                MustCheckNow = False
                Return True
            End If

            Rem Work out if dow is OK
            Rem *** Do the not so simply checks first
            Rem *** First Day of the week is 1

            If Schedule.Length = 0 Then Schedule = "03|YYYYYYY"

            ' Schedule is read as one type digit, then the minutes or times, then "|" and seven
            ' Y/N day flags starting on Sunday. "03|YYYYYYY" gives type 0, every 3 minutes, every
            ' day. "113:08,17:30|NYYYYYN" gives type 1, at 13:08 and 17:30, Monday to Friday.
            TypeS = Val(Mid(Schedule, 1, 1))
            Sched = Mid(Schedule, 2)
            Dim pos As Short = InStr(1, Sched, "|")
            ' If Schedule has no "|" then pos is 0 and Mid gets a negative length and throws, so
            ' CheckNow ends in the Catch and returns False.
            StoredType = Mid(Sched, 1, pos - 1)
            DaysOfWeek = Mid(Sched, pos + 1)

            ' A day flag of "N" stops the check before the type is looked at. A flags string
            ' shorter than seven characters gives "" for the missing days, which counts as
            ' allowed.
            If Mid(DaysOfWeek, Weekday(Today, FirstDayOfWeek.Sunday), 1) = "N" Then
                Return False
            End If

            Select Case TypeS  'Minutes or absolute time
                Case 0
                    ' A positive minute count in the schedule overwrites CheckEveryMins, so the
                    ' schedule wins over the stored field. "0" or a non-number keeps the field's
                    ' value.
                    If Val(StoredType) > 0 Then CheckEveryMins = Val(StoredType)
                    If CheckEveryMins > 0 Then
                        DiffMins = DateDiff(DateInterval.Minute, LastChecked, Now)
                        If DiffMins >= Me.CheckEveryMins Then Return True
                    Else
                        ' With no positive interval the account is due once more than 30 seconds
                        ' have passed since LastChecked.
                        DiffSeconds = DateDiff(DateInterval.Second, LastChecked, Now)
                        If DiffSeconds > 30 Then
                            Return True
                        End If
                    End If
                Case 1, 2 'Time(s)
                    nowHours = Now.Hour
                    NowMinutes = Now.Minute
                    StoredHour = LastChecked.Hour
                    StoredMinute = LastChecked.Minute
                    ' Only the hour and minute are compared. When LastChecked already falls in the
                    ' current hour and minute, the account is not due again in that minute.
                    If StoredHour <> nowHours Or StoredMinute <> NowMinutes Then
                        Dim tmpA() As String = Split(StoredType, ",")
                        Dim i As Short
                        For i = 0 To UBound(tmpA)
                            If tmpA(i).Length > 0 Then
                                Now1 = Now.Date & " " & TimeValue(tmpA(i))
                                ' A listed time only matches while the clock is inside that
                                ' minute, so CheckNow must be called at least once a minute for
                                ' fixed times to fire.
                                If Now1.Hour = nowHours And Now1.Minute = NowMinutes Then
                                    Return True
                                End If
                            End If
                        Next
                    End If
            End Select

        Catch
            ' Any error, and any path that falls out of the Select, returns the default False, so
            ' the account is not due.
            SystemError("CheckNow", "")
        End Try
    End Function

    Public Function CheckedEvery() As String
        Dim tmpR, tmpDows, Sched, DowS As String
        Dim posDOW As Short
        Dim Mins As String
        Dim DaysOfWeek As String
        Dim fc As Short

        Try
            tmpDows = ""
            tmpR = ""
            Sched = Me.Schedule
            ' Parses the schedule the same way as CheckNow so the text matches what is scheduled.
            ' An empty schedule is shown from CheckEveryMins, so 5 shows "Every 5 Minutes".
            If Sched.Length = 0 Then Sched = "0" & CheckEveryMins & "|YYYYYYY"
            DowS = Mid(Sched, 1, 1)
            Sched = Mid(Sched, 2)
            posDOW = InStr(1, Sched, "|")
            DaysOfWeek = Mid(Sched, posDOW + 1)
            Mins = Mid(Sched, 1, posDOW - 1)

            Select Case DowS
                Case "0", ""
                    tmpR = "Every " & Mins & " Minutes"
                Case "1", "2"
                    ' Times are listed with spaces instead of commas, so "113:08,17:30|YYYYYYY"
                    ' gives "Daily At 13:08 17:30".
                    tmpR = "Daily At " & Replace(Mins, ",", " ")
            End Select

            ' Day names are added in brackets only when at least one day is switched off. An all-Y
            ' schedule shows no days.
            If InStr(1, DaysOfWeek, "N") > 0 Then
                fc = 1
                Do
                    If Mid(DaysOfWeek, fc, 1) = "Y" Then tmpDows = tmpDows & WeekdayName(fc, True, FirstDayOfWeek.Sunday) & ","
                    fc = fc + 1
                Loop Until fc > 7
                If tmpDows.Length > 0 Then tmpDows = Mid(tmpDows, 1, Len(tmpDows) - 1)
                tmpR = tmpR & " (" & tmpDows & ")"
            End If
            Return tmpR
        Catch
            SystemError("clsAccount.CheckedEvery", "")
            Return ""
        End Try
    End Function



    Private Sub AssignSentItemsFolderToOutbox()
        Try
            Dim tmpFolder As clsUserFolder = Core.Folders.SentItemsFolder
            If tmpFolder IsNot Nothing Then
                For Each tmpTrigger As clsAccountTrigger In Triggers
                    ' Only triggers with no folder set get the sent items folder. Existing choices
                    ' are kept, and nothing changes when no sent items folder exists.
                    If tmpTrigger.SaveToFolderID.Length = 0 Then
                        tmpTrigger.SaveToFolderID = tmpFolder.ID
                    End If
                Next
            End If
        Catch
            SystemError("clsAccount.AssignSentItemsFolderToOutbox", "")
        End Try
    End Sub

    Public Function InternalDatabaseName() As String
        Try
            Dim tmpR As String = Replace(OrganizationName, " ", "_")
            If Len(tmpR) = 0 Then tmpR = "Admin"
            tmpR = "Email2DBI_" & tmpR
            ' Spaces become underscores, an organization with no name becomes "Admin", and the
            ' result is cut to 123 characters. For example, "Head Office" gives
            ' "Email2DBI_Head_Office".
            If tmpR.Length > 123 Then tmpR = Mid(tmpR, 1, 123)
            Return tmpR
        Catch
            SystemError("clsAccount.InternalDatabaseName", "")
            Return ""
        End Try
    End Function

    'The value of the account member with this name, or "" when there is none
    Public ReadOnly Property Item(ByVal Name As String) As String
        Get
            On Error Resume Next
            Item = ""
            Item = CStr(CallByName(Me, Name, CallType.Get))
        End Get
    End Property

    Public Sub New()
        On Error Resume Next
        AccountID = UniqueKey()
        ' LastChecked far in the past makes the first CheckNow on a minute schedule due at once.
        LastChecked = DateSerial(2000, 1, 1)
        CreatedDate = Now
        CheckEveryMins = 3
        ' Matches CheckEveryMins 3 in the format CheckNow reads.
        Schedule = "03|YYYYYYY"
        Enabled = True
        IMAPFolder = "inbox"
        IMAPLeaveMessageOn = True
        IMAPMarkAsRead = False
        ' The last-message markers start at today's midnight.
        IMAPLastEmail = Today
        ServerLastEmail = Today
        RSSLastMessage = Today
        MailServerPOP3 = True
        StoreFull = True
        Dropbox = True
        HTTPFollow = True
        HTTPClean = True
        DBMSGBody = True
        OrganizationID = Core.Organizations(1).ID
        Archive = Core.GlobalSettings.Archive
        ArchiveDays = Core.GlobalSettings.ArchiveDays
        ' 2 leaves messages unchanged after processing, as listed for MarkAsReadType.
        MarkAsReadType = 2
        Triggers = New colTriggers
        Triggers.Parent = Me
    End Sub

End Class
