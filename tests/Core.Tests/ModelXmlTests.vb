''' <summary>
''' Serialises Core's model classes to XML and reads them back: every action class, an account with
''' its trigger, organisations, users, folders, snippets, the filtered account and trigger forms,
''' the last-mail marks and the global settings. Most checks compare the two texts after Filled
''' removes empty elements, then check the values whose encoding matters: entities, encrypted
''' passwords, times and parent links. Core.SystemErrorLast is cleared before serialising, so a null
''' afterwards shows that neither write nor read logged an error.
''' </summary>
Public Class ModelXmlTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    ''' <summary>
    ''' MemberData needs one object array per case, so each class name becomes a single-element
    ''' array and each class runs as its own theory case. Dotted names such as "CRMUpdate.MSD" are
    ''' passed to NewObject as they stand.
    ''' </summary>
    Public Shared ReadOnly Property ActionClasses As IEnumerable(Of Object())
        Get
            Dim Names() As String = {"AddKeywords", "Amazon", "Attachments", "Azure", "AzureBlob", "AzureTable", "COM", "Comment", "CRM",
                "CRMUpdate.MSD", "CRMGet.SFDC", "CRMAttach", "CSV", "DatabaseLookup", "DatabaseUpdate", "DatabaseCommand", "DatabaseUpdateCustom",
                "DatabaseStream", "DNS", "DropboxDownload", "DropboxUpload", "ExchangeAdd", "ExchangeAppointment", "ExchangeContact", "ExchangeIMAdd",
                "ExchangeIMGroup", "ExchangeIMSend", "ExchangeJunk", "ExchangeNote", "ExchangeMove", "ExchangeOutOfOffice", "ExchangeTask", "Excel",
                "Facebook", "FileOps", "ForEach", "Forward", "FTP", "GeoIP", "GoogleDriveDownload", "GoogleDriveUpload", "Include", "HTTPDownload",
                "HTTPGet", "HTTPPost", "HTTPSoap", "JSONGet", "If", "Else", "EndIf", "End", "Label", "Goto", "NextLoop", "ExitLoop", "Jabber",
                "LDAPSearch", "LDAPUpdate", "LinkedIn", "Message", "MessageFile", "OutlookContact", "PassTo", "Popup", "Print", "QuickBooks",
                "Replace", "Report", "Run", "SaveAsPDF", "S3Upload", "Script", "SendTCP", "Service", "Set", "SharePointGetItem",
                "SharePointUpdateItem", "SharePointUpload", "SkyDriveDownload", "SkyDriveUpload", "SMS", "TextFile", "Translate",
                "TranslateDetect", "TranslateSpeak", "Twitter", "UpdateToken", "Validation", "VCal", "WebDav"}
            Return Names.Select(Function(N) New Object() {N})
        End Get
    End Property

    ' Each class has its own XML getter and setter: a reload through AddXML must give the same class,
    ' ID, condition and text.
    <Theory>
    <MemberData(NameOf(ActionClasses))>
    Public Sub EveryActionReloadsAsItself(ClassName As String)
        Dim Actions As New colActions
        Dim Made As Object = Actions.NewObject(ClassName)
        ' The "&amp;" in the condition must survive escaping on write and unescaping on read.
        Made.Condition = "<Line>And|%Customer%|?|Bob &amp; Co</Line>"
        ' An Include needs a snippet that exists. Building its ID from the action's ID keeps it
        ' distinct from the snippets of other cases in the shared collection.
        If ClassName = "Include" Then Made.SnippetID = Core.Snippets.Add(New clsSnippet With {.ID = "S" & Made.ID, .Name = "Footer"}).ID
        If ClassName = "SharePointGetItem" Then Made.View = "All Items"
        If ClassName = "SaveAsPDF" Then Made.Password = "pdf-pw"
        ' It is cleared here so that the assert below sees only errors raised by this XML write
        ' and reload.
        Core.SystemErrorLast = Nothing
        Dim Text As String = Made.XML

        Dim Loaded As Object = Actions.AddXML(Text)

        Assert.Null(Core.SystemErrorLast)
        Assert.IsType(Made.GetType, Loaded)
        Assert.Equal(Made.ID, Loaded.ID)
        Assert.Equal(Filled(Text), Filled(Loaded.XML))
        Assert.False(String.IsNullOrEmpty(Loaded.ActionDescription))
        If ClassName = "SharePointGetItem" Then Assert.Equal("All Items", Loaded.View)
        ' The PDF password must not appear as plain text in the XML, yet it must come back on
        ' reload.
        If ClassName = "SaveAsPDF" Then Assert.DoesNotContain("pdf-pw", Text) : Assert.Equal("pdf-pw", Loaded.Password)
        ' Add returns the same instance it was given, not a copy.
        Assert.Same(Made, New colActions().Add(Made))
    End Sub

    ' An account with a trigger, a field and actions comes back whole, times and password included,
    ' and the reloaded trigger's lists belong to it.
    <Fact>
    Public Sub AccountWithTriggerRoundTrips()
        ' The name carries a bare "&" and a literal "&lt;", so escaping must not double or drop an
        ' entity. The IMAP password is written with an "enc:" prefix.
        Dim Account As New clsAccount With {.XMLIncludeTriggers = True, .Name = "Orders & Returns &lt;", .IMAP = True, .IMAPPassword = "s3cret", .IMAPServer = "127.0.0.1"}
        Account.CreatedDate = #3/4/2026 2:30:15 PM#
        Account.LastChecked = #3/5/2026 8:01:02 AM#
        Dim Trigger As New clsAccountTrigger With {.Name = "New order"}
        ' Parent is set before the trigger is added. After reload, the parent links are checked on
        ' the loaded objects.
        Account.Triggers.Parent = Account
        Account.Triggers.Add(Trigger)
        Trigger.ReceivedAfter = #1/2/2026 7:00:00 AM#
        Trigger.FieldsToProcess.AddXML(New clsTriggerField With {.Name = "OrderNo", .LookFor = "Order:"}.XML)
        ' The If is paired with an EndIf so that the list is closed. Both actions must come back,
        ' giving a count of 2.
        Trigger.ActionList.AddXML(Trigger.ActionList.NewObject("If").XML)
        Trigger.ActionList.AddXML(Trigger.ActionList.NewObject("EndIf").XML)
        Core.SystemErrorLast = Nothing
        Dim Text As String = Account.XML

        ' XMLIncludeTriggers is set on the loading side as well, so the triggers in the text are
        ' read back.
        Dim Loaded As New clsAccount With {.XMLIncludeTriggers = True}
        Loaded.XML = Text

        Assert.Null(Core.SystemErrorLast)
        Assert.Equal(Filled(Text), Filled(Loaded.XML))
        Assert.Contains("<IMAPPassword>enc:", Text)
        Assert.Equal("s3cret", Loaded.IMAPPassword)
        Assert.Equal(Account.Name, Loaded.Name)
        Assert.Equal(Account.CreatedDate, Loaded.CreatedDate)
        Dim LoadedTrigger As clsAccountTrigger = Loaded.Triggers(1)
        Assert.Equal(#1/2/2026 7:00:00 AM#, LoadedTrigger.ReceivedAfter)
        Assert.Same(Loaded, LoadedTrigger.Parent)
        Assert.Same(LoadedTrigger, LoadedTrigger.FieldsToProcess.Parent)
        Assert.Same(LoadedTrigger, LoadedTrigger.ActionList.Parent)
        Assert.Equal(2, LoadedTrigger.ActionList.Count)
    End Sub

    <Fact>
    Public Sub UsersFoldersOrganisationsAndSnippetsRoundTrip()
        Dim Org As New clsUserOrganization With {.Name = "Acme", .Domain = "acme.test", .Constants = "Region=North"}
        Dim Orgs As New colOrganization
        Orgs.Add(Org)
        Dim Users As New colUsers
        Users.Add(New clsUser With {.UserName = "ann", .Password = Core.MD5Hash("pw"), .Email = "ann@acme.test", .OrganizationID = Org.ID, .Admin = True})
        Dim Folders As New colUserFolders
        Folders.Add(New clsUserFolder With {.Name = "Inbox", .Email = "sales", .OrganizationID = Org.ID, .RecordNo = 7})
        Dim Snippets As New colSnippets
        Dim Snippet As New clsSnippet With {.ID = "SN1", .Name = "Footer", .OrganizationID = Org.ID, .Dated = #2/3/2026 4:05:06 PM#}
        Snippet.ActionList.AddXML(Snippet.ActionList.NewObject("Set").XML)
        Snippets.Add(Snippet)

        ' Each collection is reloaded through its XML property in an object initializer.
        Dim Orgs2 As New colOrganization With {.XML = Orgs.XML}
        Dim Users2 As New colUsers With {.XML = Users.XML}
        Dim Folders2 As New colUserFolders With {.XML = Folders.XML}
        Dim Snippets2 As New colSnippets With {.XML = Snippets.XML}

        Assert.Equal(Filled(Orgs.XML), Filled(Orgs2.XML))
        Assert.Equal(Filled(Users.XML), Filled(Users2.XML))
        Assert.Equal(Filled(Folders.XML), Filled(Folders2.XML))
        Assert.Equal(Filled(Snippets.XML), Filled(Snippets2.XML))
        ' Organisations are read by 1-based position, and snippets by ID.
        Assert.Equal("Region=North", Orgs2(1).Constants)
        Assert.Equal(1, Snippets2("SN1").ActionList.Count)
    End Sub

    ' The filtered forms: a user sees the organisation's accounts plus one sample, the web service
    ' gets the enabled validation actions, the enabled-only list drops disabled triggers, and a
    ' subset updates only the trigger header.
    <Fact>
    Public Sub FilteredFormsCarryTheirPart()
        Dim Mine As New clsAccount With {.Name = "Mine", .OrganizationID = "O1"}
        Dim Other As New clsAccount With {.Name = "Other", .OrganizationID = "O2"}
        ' A Sample account from another organisation should still reach a user of O1, while Other
        ' should not.
        Dim Sample As New clsAccount With {.Name = "Sample", .OrganizationID = "O2", .Sample = True}
        Dim Accounts As New colAccounts
        For Each A As clsAccount In {Mine, Other, Sample}
            Accounts.Add(A)
            A.Triggers.Parent = A
        Next
        Dim Shown As New colTriggers
        ' Live is held both by Shown and by Mine.Triggers. Shown serves the enabled-only check,
        ' and Mine carries Live into the web-service XML.
        Dim Live As clsAccountTrigger = Shown.Add(New clsAccountTrigger With {.Name = "Live"})
        Shown.Add(New clsAccountTrigger With {.Name = "Off", .Enabled = False})
        Mine.Triggers.Add(Live)
        Dim Check As clsActionValidation = Live.ActionList.NewObject("Validation")
        Check.ConfirmationHTML = "<p>Thanks</p>"
        ' In the web-service output the survey fields appear as an XML fragment, while
        ' ConfirmationHTML is entity-escaped as text.
        Check.SurveyFieldsXML = "<Field><Name>Rating</Name><Label>A &amp; B</Label></Field>"
        Live.ActionList.AddXML(Check.XML)
        Dim User As New clsUser With {.OrganizationID = "O1"}

        Dim ForUser As String = Accounts.XMLForOrganization(User)
        Assert.Contains("<Name>Mine</Name>", ForUser)
        Assert.Contains("<Name>Sample</Name>", ForUser)
        Assert.DoesNotContain("<Name>Other</Name>", ForUser)
        Dim ForService As String = Accounts.XMLForWebService(Nothing, Mine)
        Assert.Contains("<ConfirmationHTML>&lt;p&gt;Thanks&lt;/p&gt;</ConfirmationHTML>", ForService)
        Assert.Contains("<Label>A &amp; B</Label>", ForService)
        Assert.Equal(Check.SurveyFieldsXML, CType(New colActions().AddXML(Check.XML), clsActionValidation).SurveyFieldsXML)
        Assert.Contains("<TriggerName>Live</TriggerName>", Shown.XMLEnabledOnly)
        Assert.DoesNotContain("<TriggerName>Off</TriggerName>", Shown.XMLEnabledOnly)

        ' Copy starts as a full clone of Live. XMLSubset from a trigger with the same TriggerID
        ' replaces the name and the sender filter but leaves the single action untouched.
        Dim Copy As New clsAccountTrigger With {.XML = Live.XML}
        Copy.XMLSubset = New clsAccountTrigger With {.TriggerID = Live.TriggerID, .Name = "Renamed", .FromAddressLIKE = "*@acme.test"}.XMLSubset
        Assert.Equal("Renamed", Copy.Name)
        Assert.Equal("*@acme.test", Copy.FromAddressLIKE)
        Assert.Equal(1, Copy.ActionList.Count)
    End Sub

    ' Each account's last-mail marks keep their time; an entry for an account not held is skipped.
    <Fact>
    Public Sub LastDatesKeepTheirTimeAndSkipUnknownAccounts()
        ' Gone has no counterpart in After. Its mark must be skipped without error, while Kept's
        ' time moves to Reloaded through the shared AccountID.
        Dim Gone As New clsAccount With {.IMAP = True}
        Dim Kept As New clsAccount With {.IMAP = True, .IMAPLastEmail = #6/7/2026 9:10:11 AM#}
        Dim Before As New colAccounts
        Before.Add(Gone)
        Before.Add(Kept)
        Dim After As New colAccounts
        Dim Reloaded As New clsAccount With {.AccountID = Kept.AccountID, .IMAP = True}
        After.Add(Reloaded)

        After.LastDatesXML = Before.LastDatesXML

        Assert.Equal(#6/7/2026 9:10:11 AM#, Reloaded.IMAPLastEmail)
    End Sub

    ' Settings go to the server as XML and to SETTINGS.XML in the data folder; both read back.
    <Fact>
    Public Sub GlobalSettingsSaveAndLoadInBothForms()
        ' A MailServerMaxRelays of 0 reads back as 500, as asserted below. The URL gains a
        ' trailing slash on load, and the "&" in the firewall password must round-trip.
        Dim Settings As New clsGlobalSettings With {.WebAccessPort = 8123, .WebAccessBindTo = "127.0.0.1", .FirewallPassword = "fw&pw",
            .WebServicesURL = "http://127.0.0.1:8090", .MailServerMaxRelays = 0, .AdminEmail = "admin@acme.test"}

        Dim FromServer As New clsGlobalSettings
        ' SaveGlobalData(True) returns the XML meant for the server, and LoadGlobalData(True,
        ' text) reads it back. SaveGlobalData(False) writes the file that the parameterless
        ' LoadGlobalData reads.
        Assert.True(FromServer.LoadGlobalData(True, Settings.SaveGlobalData(True)))
        Settings.SaveGlobalData(False)
        Dim FromFile As New clsGlobalSettings
        Assert.True(FromFile.LoadGlobalData())

        For Each Loaded As clsGlobalSettings In {FromServer, FromFile}
            Assert.Equal(8123S, Loaded.WebAccessPort)
            Assert.Equal("127.0.0.1", Loaded.WebAccessBindTo)
            Assert.Equal("fw&pw", Loaded.FirewallPassword)
            Assert.Equal("http://127.0.0.1:8090/", Loaded.WebServicesURL)
            Assert.Equal(500S, Loaded.MailServerMaxRelays)
            Assert.Equal("admin@acme.test", Loaded.AdminEmail)
        Next
        ' The file name is appended straight to DDFPath, so that path already ends with a
        ' separator.
        Assert.True(IO.File.Exists(Core.DDFPath & "SETTINGS.XML"))
    End Sub

    ' An empty element reads back as a missing one: only filled elements must come back.
    Private Shared Function Filled(ByVal XML As String) As String
        ' The backreference \1 removes only a pair with the same name and nothing between the
        ' tags, together with the whitespace before it. "<Note></Note>" goes, while "<Note/>" and
        ' "<A></B>" stay. Dots are allowed in names.
        Return Text.RegularExpressions.Regex.Replace(XML, "\s*<([\w.]+)></\1>", "")
    End Function
End Class
