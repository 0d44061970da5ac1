' Holds every application-wide setting as public fields, fills them with defaults in the
' constructor, then overrides paths and web access values from two registry keys opened there.
' LoadGlobalData reads most of the same fields from a settings XML file, or from an XML string
' passed in by a remote caller, and then forces a few limits into range. SaveGlobalData writes
' those fields under the same tag names, either to the file or as a header-less section string.
' Load and Save hand the work to Core.Server, and the remaining helpers build field lists for a
' trigger and shift UTC dates by a stored offset.
Option Compare Text

''' <summary>
''' Constructing this class also sets shared Core values: the encryption password, application
''' paths, reserved word tables and syntax colours. Creating an instance therefore has effects
''' beyond the object itself.
''' </summary>
Public Class clsGlobalSettings

    ' --------------
    '  The properties in this class map to the same member variables of the Email2DB core object
    ' ---------------

    Public OutgoingSendType As Int16 = 0
    Public DefaultFromAddress As String
    Public AdminEmail As String
    Public SendDailyLogToAdmin As Boolean
    Public SendErrorsToAdmin As Boolean
    ''' <summary>
    ''' DeleteLogDays defaults to 90 in the constructor and is read from and written to the settings
    ''' XML alongside DeleteLog.
    ''' </summary>
    Public DeleteLog As Boolean, DeleteLogDays As Int16
    ''' <summary>
    ''' Port fields are Int16, so they hold at most 32767; a larger value cannot be stored, and
    ''' conversion into them overflows.
    ''' </summary>
    Public ProxyServer As String, ProxyPort As Int16, FirewallType As Int16
    Public FirewallIP As String, FirewallPort As Int16, FirewallUser As String, FirewallPassword As String
    Public Themes As Boolean, Theme As Int16, ThemeFontSize As Int16, RightToLeft As Boolean                     ' Settings for the client interface
    Public LogLevel As Int16            'Logging level
    Public Archive As Boolean, ArchiveDays As Int16
    Public AskExit As Boolean
    Public ValidateOutgoing As Boolean
    Public ExtendedRegEx As Boolean   ' should we use extended regular expressions?
    Public MailServerListenIncoming As Boolean, MailServerBindTo As String
    Public MailServerPort As Int16, MailServerPortSSL As Int16, MailServerPOP3Port As Int16, MailServerIMAPPort As Int16
    Public MailServerRelayIP As String
    Public MailServerDNSServer As String
    Public MailServerHostName As String
    Public MailServerRequireAuthentication As Boolean
    Public MailServerAutoWhiteList As Boolean, MailServerAutoWhiteListUsers As Boolean
    Public MailServerGreyListing As Boolean
    Public MailServerRejectNoMX As Boolean
    Public MailServerUseRBL As Boolean, MailServerRBLList As String
    ''' <summary>
    ''' In LoadGlobalData this is forced into 1..50000, and anything outside becomes 10000; the
    ''' constructor default of 5000 already lies in that range.
    ''' </summary>
    Public MailServerMaxMessageSize As Integer
    Public MailServerScriptInBound As String, MailServerScriptInBoundEnabled As Boolean
    Public MailServerScriptOutBound As String, MailServerScriptOutBoundEnabled As Boolean
    Public MailServerSpam As Boolean, MailServerSpamAutoIndex As Boolean, MailServerSpamScoreInSubject As Boolean
    ''' <summary>
    ''' The constructor defaults are a score of 6 and a refuse score of 9.
    ''' </summary>
    Public MailServerSpamScore As Int16, MailServerSpamRefuseScore As Int16
    Public MailServerSpamRefuseOption As Int16
    Public MailServerSpamMove As Boolean, MailServerSpamFolder As String, MailServerSpamDeleteDays As Int16
    Public MailServerSpamSURBL As Boolean, MailServerSpamHTMLDiff As Int16, MailServerSpamHTMLBlank As Int16
    Public MailServerBackupDomains As String
    Public MailServerAuthenticationTypes As Int16
    Public MailServerUseSmartHost As Boolean
    Public MailServerSmartHostIP As String
    Public MailServerSmartHostPort As Int16
    Public MailServerSmartHostUserName As String
    Public MailServerSmartHostPassword As String
    Public MailServerSmartHostSSLOption As Int16
    Public MailServerOutgoingSendClient As Boolean
    ''' <summary>
    ''' In LoadGlobalData this is kept within 1..2000, and anything outside becomes 500.
    ''' </summary>
    Public MailServerMaxRelays As Int16
    ''' <summary>
    ''' In LoadGlobalData only a lower bound applies: zero or negative becomes 100, and any positive
    ''' value is kept.
    ''' </summary>
    Public MailServerMaxRecipients As Int16
    Public SMSAccount As String, SMSPassword As String, SMSFrom As String
    Public WebAccess As Boolean, WebAccessPort As Int16
    Public WebAccessDNS As String
    Public WebAccessBindTo As String
    Public WebAccessExternalDNS As String
    Public WebServicesURL As String
    Public WebServiceUseToGetMeta As Boolean
    Public FaxPort As Int16
    ''' <summary>
    ''' Neither IMAP count is read or written by LoadGlobalData or SaveGlobalData, so they keep the
    ''' constructor defaults of 25 per cycle and 100 per run unless assigned from outside.
    ''' </summary>
    Public IMAPMessagesPerCycle As Int16
    Public IMAPMessagesPerRun As Int16
    Public TimeZoneOffSet As String
    ''' <summary>
    ''' SSLCertStorePW goes through the password path on both sides: AppendPassword when saving and
    ''' Extract with its last flag True when loading.
    ''' </summary>
    Public SSLCertStore As String, SSLCertSubject As String, SSLCertPFXFile As String, SSLCertStorePW As String
    Public MessageStoreAzure As Boolean, MessageStoreAzureAccount As String, MessageStoreAzureKey As String
    Public MetaDataKeepRevisions As Boolean
    Public PSLTranslateURL As String

    ' --------------------------------------
    '   Public properties that link directly to the registry
    '
    ' --------------------------------------
    Public Registry As Microsoft.Win32.RegistryKey
    Public PTLRegistry As Microsoft.Win32.RegistryKey

    ' --------------------------------------------
    '   Information about the timezone of the agent and the local server (used for the core system clock Core.Now
    ' --------------------------------------------
    Public TimeZoneDifference As Integer                 ' Difference from UTC or GMT


    ' --------------------------------------
    '  Used to encode critical data in XML and in the registry
    '
    ' --------------------------------------
    Private CEncode As New Chilkat.Crypt2


    ''' <summary>
    ''' Returns whatever Core.Server.GetGlobalSettings returns; this class does none of the loading
    ''' itself.
    ''' </summary>
    Public Function Load() As Boolean
        ' This will load the settings from the registry and the Internet Server (via Web Access)
        Load = Core.Server.GetGlobalSettings
    End Function

    ''' <summary>
    ''' Returns the result of Core.Server.PutGlobalSettings unchanged.
    ''' </summary>
    Public Function Save() As Boolean
        ' Save the settings back to the internet server
        Save = Core.Server.PutGlobalSettings
    End Function

    ' ---------------------------------------------
    '  Load the settings from the registry
    ' ---------------------------------------------
    Private Function InitSettings() As Boolean
        ' Called only from the constructor, after Registry and PTLRegistry are opened. An
        ' exception stops the remaining reads, so values after the failing line keep their
        ' constructor defaults, for example WebAccessPort stays 8855.
        Try

            ' GetValue with a second argument returns that default when the value name is absent,
            ' so ToString always has an object to work on as long as the key itself is open.
            Core.AppDomain = PTLRegistry.GetValue("AppDomain", "http://www.vendor.example").ToString
            Core.AppOrderPage = PTLRegistry.GetValue("AppOrderPage", "http://www.vendor.example/order.aspx").ToString
            Core.AppSupportPage = PTLRegistry.GetValue("AppSupportPage", "http://www.vendor.example/support.aspx").ToString
            Core.AppRegisterPage = PTLRegistry.GetValue("AppRegisterPage", "http://www.vendor.example/register.aspx").ToString

            ' Get the path to the main application command line - this should be in the registry
            Core.DDFPath = Registry.GetValue("DDFPath", Core.GetDDFPath).ToString
            ' An empty default makes a missing RootPath detectable by length, and the next lines
            ' then substitute the fixed install folder.
            Core.AppPath = Registry.GetValue("RootPath", "").ToString
            Core.DDFPathClient = Core.GetDDFPathClient
            If Core.AppPath.Length = 0 Then Core.AppPath = "C:\Program Files\Email2DBV3\"
            ' Guarantees a trailing backslash, so file names can be appended directly; "D:\Apps"
            ' becomes "D:\Apps\", while "D:\Apps\" is left as it is.
            If Microsoft.VisualBasic.Right(Core.AppPath, 1) <> "\" Then Core.AppPath += "\"

            ' An empty DDFPath stays empty here rather than becoming a lone "\", which would point
            ' at the drive root.
            If Core.DDFPath.Length > 0 Then
                If Microsoft.VisualBasic.Right(Core.DDFPath, 1) <> "\" Then Core.DDFPath += "\"
            End If

            WebAccessDNS = Registry.GetValue("WebAccessDNS", "127.0.0.1").ToString
            ' CShort converts the registry string; a value such as "70000" overflows Int16 and
            ' jumps to the Catch, after every earlier assignment has already been made.
            WebAccessPort = CShort(Registry.GetValue("WebAccessPort", "8005"))

        Catch
            Core.SystemError("GlobalSettings.InitSettings", "")
        End Try

    End Function

    ' --------------------------------------
    '  Get data about the organization - here we are loading information as send by the Web Access application
    ' --------------------------------------
    Public Function LoadGlobalData(Optional ByRef ForRemote As Boolean = False, Optional ByRef RemoteXML As String = "") As Boolean
        Dim Loaded As Boolean

        Try
            Dim XML As clsXML = New clsXML

            ' A remote caller supplies the XML text directly and no file is read; otherwise the
            ' settings file is loaded into the same clsXML object.
            If ForRemote Then
                XML.XML = RemoteXML
            Else
                Loaded = XML.XMLReadFile("SETTINGS.XML")
            End If


            With XML
                ' When the XML text is empty, no field is touched and current values remain. The
                ' limit checks below still run, and the method still returns True.
                If .XML.Length > 0 Then
                    ' Tag names here must match those written by SaveGlobalData. A last flag of
                    ' True appears only for the five secret fields that SaveGlobalData writes with
                    ' AppendPassword.
                    .Extract(AdminEmail, "AdminEmail", False, False)
                    .Extract(ProxyPort, "ProxyPort", False, False)
                    .Extract(ProxyServer, "ProxyServer", False, False)
                    .Extract(SendDailyLogToAdmin, "SendDailyLogToAdmin", False, False)
                    .Extract(SendErrorsToAdmin, "SendErrorsToAdmin", False, False)
                    .Extract(DefaultFromAddress, "DefaultFromAddress", False, False)
                    .Extract(ValidateOutgoing, "ValidateOutgoing", False, False)
                    .Extract(FirewallIP, "FirewallIP", False, False)
                    .Extract(FirewallPassword, "FirewallPassword", False, True)
                    .Extract(FirewallPort, "FirewallPort", False, False)
                    .Extract(FirewallType, "FirewallType", False, False)
                    .Extract(FirewallUser, "FirewallUser", False, False)
                    .Extract(MailServerListenIncoming, "MailServerListenIncoming", False, False)
                    .Extract(MailServerAutoWhiteList, "MailServerAutoWhiteList", False, False)
                    .Extract(MailServerAutoWhiteListUsers, "MailServerAutoWhiteListUsers", False, False)
                    .Extract(MailServerBindTo, "MailServerBindTo", False, False)
                    .Extract(MailServerDNSServer, "MailServerDNSServer", False, False)
                    .Extract(MailServerGreyListing, "MailServerGreyListing", False, False)
                    .Extract(MailServerHostName, "MailServerHostName", False, False)
                    .Extract(MailServerPort, "MailServerPort", False, False)
                    .Extract(MailServerPortSSL, "MailServerPortSSL", False, False)
                    .Extract(MailServerRejectNoMX, "MailServerRejectNoMX", False, False)
                    .Extract(MailServerRelayIP, "MailServerRelayIP", False, False)
                    .Extract(MailServerRequireAuthentication, "MailServerRequireAuthentication", False, False)
                    .Extract(MailServerScriptInBound, "MailServerScriptInBound", False, False)
                    .Extract(MailServerScriptInBoundEnabled, "MailServerScriptInBoundEnabled", False, False)
                    .Extract(MailServerScriptOutBound, "MailServerScriptOutBound", False, False)
                    .Extract(MailServerScriptOutBoundEnabled, "MailServerScriptOutBoundEnabled", False, False)
                    .Extract(MailServerIMAPPort, "MailServerIMAPPort", False, False)
                    .Extract(MailServerPOP3Port, "MailServerPOP3Port", False, False)
                    .Extract(MailServerUseRBL, "MailServerUseRBL", False, False)
                    .Extract(MailServerRBLList, "MailServerRBLList", False, False)
                    .Extract(MailServerSpam, "MailServerSpam", False, False)
                    .Extract(MailServerSpamAutoIndex, "MailServerSpamAutoIndex", False, False)
                    .Extract(MailServerSpamDeleteDays, "MailServerSpamDeleteDays", False, False)
                    .Extract(MailServerSpamFolder, "MailServerSpamFolder", False, False)
                    .Extract(MailServerSpamMove, "MailServerSpamMove", False, False)
                    .Extract(MailServerSpamRefuseOption, "MailServerSpamRefuseOption", False, False)
                    .Extract(MailServerSpamRefuseScore, "MailServerSpamRefuseScore", False, False)
                    .Extract(MailServerSpamScore, "MailServerSpamScore", False, False)
                    .Extract(MailServerSpamScoreInSubject, "MailServerSpamScoreInSubject", False, False)
                    .Extract(MailServerSpamSURBL, "MailServerSpamSURBL", False, False)
                    .Extract(MailServerSpamHTMLBlank, "MailServerSpamHTMLBlank", False, False)
                    .Extract(MailServerSpamHTMLDiff, "MailServerSpamHTMLDiff", False, False)
                    .Extract(MailServerBackupDomains, "MailServerBackupDomains", False, False)
                    .Extract(MailServerAuthenticationTypes, "MailServerAuthenticationTypes", False, False)
                    .Extract(MailServerMaxMessageSize, "MailServerMaxMessageSize", False, False)
                    .Extract(MailServerUseSmartHost, "MailServerUseSmartHost", False, False)
                    .Extract(MailServerSmartHostPassword, "MailServerSmartHostPassword", False, True)
                    .Extract(MailServerSmartHostIP, "MailServerSmartHostIP", False, False)
                    .Extract(MailServerSmartHostPort, "MailServerSmartHostPort", False, False)
                    .Extract(MailServerSmartHostSSLOption, "MailServerSmartHostSSLOption", False, False)
                    .Extract(MailServerSmartHostUserName, "MailServerSmartHostUserName", False, False)
                    .Extract(MailServerOutgoingSendClient, "MailServerOutgoingSendClient", False, False)

                    ' Theme, OutgoingSendType, WebAccessDNS, WebAccessExternalDNS, TimeZoneOffSet
                    ' and the IMAP counts are not part of this XML. They keep their defaults or
                    ' registry values.
                    .Extract(Themes, "Themes", False, False)
                    .Extract(ThemeFontSize, "ThemeFontSize", False, False)
                    .Extract(RightToLeft, "RightToLeft", False, False)
                    .Extract(LogLevel, "LogLevel", False, False)
                    .Extract(SMSAccount, "SMSAccount", False, False)
                    .Extract(SMSPassword, "SMSPassword", False, True)
                    .Extract(SMSFrom, "SMSFrom", False, False)
                    .Extract(Archive, "Archive", False, False)
                    .Extract(ArchiveDays, "ArchiveDays", False, False)
                    .Extract(DeleteLog, "DeleteLog", False, False)
                    .Extract(DeleteLogDays, "DeleteLogDays", False, False)
                    .Extract(FaxPort, "FaxPort", False, False)

                    ' This runs after InitSettings has set WebAccessPort from the registry, so a
                    ' value taken from the XML here replaces the registry value.
                    .Extract(WebAccessPort, "WebAccessPort", False, False)
                    .Extract(WebAccessBindTo, "WebAccessBindTo", False, False)
                    .Extract(WebServicesURL, "WebServicesURL", False, False)
                    .Extract(WebServiceUseToGetMeta, "WebServiceUseToGetMeta", False, False)

                    .Extract(SSLCertPFXFile, "SSLCertPFXFile", False, False)
                    .Extract(SSLCertStore, "SSLCertStore", False, False)
                    .Extract(SSLCertStorePW, "SSLCertStorePW", False, True)
                    .Extract(SSLCertSubject, "SSLCertSubject", False, False)

                    ' Azure server message stores
                    .Extract(MessageStoreAzure, "MessageStoreAzure", False, False)
                    .Extract(MessageStoreAzureAccount, "MessageStoreAzureAccount", False, False)
                    .Extract(MessageStoreAzureKey, "MessageStoreAzureKey", False, True)

                    ' extended regular expression?
                    .Extract(ExtendedRegEx, "ExtendedRegEx", False, False)
                    .Extract(MetaDataKeepRevisions, "MetaDataKeepRevisions", False, False)
                    .Extract(MailServerMaxRelays, "MailServerMaxRelays", False, False)
                    .Extract(MailServerMaxRecipients, "MailServerMaxRecipients", False, False)

                End If
            End With

            ' Ensures a trailing "/" so ValidationURL can append a page name directly; a base
            ' ending in "Email2DB" gains the slash, and one already ending in "/" is unchanged.
            If WebServicesURL.Length > 0 Then
                WebServicesURL = Core.AppendToEndIfCharMissing(WebServicesURL, "/")
            End If

            ' Examples: 0 or 60000 become 10000, while 20000 is kept. The fallback differs from
            ' the constructor default of 5000.
            If MailServerMaxMessageSize > 50000 Or MailServerMaxMessageSize <= 0 Then
                MailServerMaxMessageSize = 10000
            End If

            ' Examples: 2001 or -5 become 500, while 2000 is kept.
            If MailServerMaxRelays > 2000 Or MailServerMaxRelays <= 0 Then
                MailServerMaxRelays = 500
            End If

            If MailServerMaxRecipients <= 0 Then
                MailServerMaxRecipients = 100
            End If

            ' True is returned even when the file could not be read; only an exception yields
            ' False.
            Return True

        Catch
            ' Fields assigned before the exception keep their new values, so a failed load can
            ' leave a mix of loaded and earlier values.
            Core.SystemError("LoadGlobalSettings", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns "" both after a local file save and after an error, so the return value alone only
    ''' carries meaning when ForRemote is True.
    ''' </summary>
    Public Function SaveGlobalData(Optional ByVal ForRemote As Boolean = False) As String
        ' --------------
        '   Save global settings to the XML for the Web Access Interface
        '
        '   NOTE - the 'ForRemote' flag is set if this information is being accessed from the web service
        '          when 'ForRemote' is set to true, the XML header line is suppressed, since it's a sub-section
        ' --------------

        Try
            Dim XML As clsXML = New clsXML

            ' The XML header is written only for the stand-alone file; the remote form is embedded
            ' in a larger document.
            If Not ForRemote Then XML.XMLAddHeader()
            ' Every setting is wrapped in a GlobalSettings section, and it must be closed by the
            ' matching XMLSectionEnd below.
            XML.XMLSectionStart("GlobalSettings")
            XML.Append(AdminEmail, "AdminEmail")
            XML.Append(ProxyPort, "ProxyPort")
            XML.Append(ProxyServer, "ProxyServer")
            XML.Append(SendDailyLogToAdmin, "SendDailyLogToAdmin")
            XML.Append(SendErrorsToAdmin, "SendErrorsToAdmin")
            XML.Append(DefaultFromAddress, "DefaultFromAddress")
            XML.Append(ValidateOutgoing, "ValidateOutgoing")
            XML.Append(FirewallIP, "FirewallIP")
            ' Secret fields use AppendPassword, which pairs with the True last flag passed to
            ' Extract when they are read back.
            XML.AppendPassword(FirewallPassword, "FirewallPassword")
            XML.Append(FirewallPort, "FirewallPort")
            XML.Append(FirewallType, "FirewallType")
            XML.Append(FirewallUser, "FirewallUser")
            XML.Append(MailServerListenIncoming, "MailServerListenIncoming")
            XML.Append(MailServerAutoWhiteList, "MailServerAutoWhiteList")
            XML.Append(MailServerAutoWhiteListUsers, "MailServerAutoWhiteListUsers")
            XML.Append(MailServerBindTo, "MailServerBindTo")
            XML.Append(MailServerDNSServer, "MailServerDNSServer")
            XML.Append(MailServerGreyListing, "MailServerGreyListing")
            XML.Append(MailServerHostName, "MailServerHostName")
            XML.Append(MailServerPort, "MailServerPort")
            XML.Append(MailServerPortSSL, "MailServerPortSSL")
            XML.Append(MailServerRejectNoMX, "MailServerRejectNoMX")
            XML.Append(MailServerRelayIP, "MailServerRelayIP")
            XML.Append(MailServerRequireAuthentication, "MailServerRequireAuthentication")
            XML.Append(MailServerScriptInBound, "MailServerScriptInBound")
            XML.Append(MailServerScriptInBoundEnabled, "MailServerScriptInBoundEnabled")
            XML.Append(MailServerScriptOutBound, "MailServerScriptOutBound")
            XML.Append(MailServerScriptOutBoundEnabled, "MailServerScriptOutBoundEnabled")
            XML.Append(MailServerIMAPPort, "MailServerIMAPPort")
            XML.Append(MailServerPOP3Port, "MailServerPOP3Port")
            XML.Append(MailServerUseRBL, "MailServerUseRBL")
            XML.Append(MailServerRBLList, "MailServerRBLList")
            XML.Append(MailServerSpam, "MailServerSpam")
            XML.Append(MailServerSpamAutoIndex, "MailServerSpamAutoIndex")
            XML.Append(MailServerSpamDeleteDays, "MailServerSpamDeleteDays")
            XML.Append(MailServerSpamFolder, "MailServerSpamFolder")
            XML.Append(MailServerSpamMove, "MailServerSpamMove")
            XML.Append(MailServerSpamRefuseOption, "MailServerSpamRefuseOption")
            XML.Append(MailServerSpamRefuseScore, "MailServerSpamRefuseScore")
            XML.Append(MailServerSpamScore, "MailServerSpamScore")
            XML.Append(MailServerSpamScoreInSubject, "MailServerSpamScoreInSubject")
            XML.Append(MailServerSpamSURBL, "MailServerSpamSURBL")
            XML.Append(MailServerSpamHTMLBlank, "MailServerSpamHTMLBlank")
            XML.Append(MailServerSpamHTMLDiff, "MailServerSpamHTMLDiff")
            XML.Append(MailServerBackupDomains, "MailServerBackupDomains")
            XML.Append(MailServerAuthenticationTypes, "MailServerAuthenticationTypes")
            XML.Append(MailServerMaxMessageSize, "MailServerMaxMessageSize")
            XML.Append(MailServerUseSmartHost, "MailServerUseSmartHost")
            XML.AppendPassword(MailServerSmartHostPassword, "MailServerSmartHostPassword")
            XML.Append(MailServerSmartHostIP, "MailServerSmartHostIP")
            XML.Append(MailServerSmartHostPort, "MailServerSmartHostPort")
            XML.Append(MailServerSmartHostSSLOption, "MailServerSmartHostSSLOption")
            XML.Append(MailServerSmartHostUserName, "MailServerSmartHostUserName")
            XML.Append(MailServerOutgoingSendClient, "MailServerOutgoingSendClient")

            XML.Append(Themes, "Themes")
            XML.Append(ThemeFontSize, "ThemeFontSize")
            XML.Append(RightToLeft, "RightToLeft")
            XML.Append(LogLevel, "LogLevel")
            XML.Append(SMSAccount, "SMSAccount")
            XML.AppendPassword(SMSPassword, "SMSPassword")
            XML.Append(SMSFrom, "SMSFrom")
            XML.Append(Archive, "Archive")
            XML.Append(ArchiveDays, "ArchiveDays")
            XML.Append(DeleteLog, "DeleteLog")
            XML.Append(DeleteLogDays, "DeleteLogDays")
            XML.Append(FaxPort, "FaxPort")
            XML.Append(WebAccessPort, "WebAccessPort")
            XML.Append(WebAccessBindTo, "WebAccessBindTo")
            XML.Append(WebServicesURL, "WebServicesURL")
            XML.Append(WebServiceUseToGetMeta, "WebServiceUseToGetMeta")

            XML.Append(SSLCertPFXFile, "SSLCertPFXFile")
            XML.Append(SSLCertStore, "SSLCertStore")
            XML.AppendPassword(SSLCertStorePW, "SSLCertStorePW")
            XML.Append(SSLCertSubject, "SSLCertSubject")

            ' Azure server message stores
            XML.Append(MessageStoreAzure, "MessageStoreAzure")
            XML.Append(MessageStoreAzureAccount, "MessageStoreAzureAccount")
            XML.AppendPassword(MessageStoreAzureKey, "MessageStoreAzureKey")

            XML.Append(ExtendedRegEx, "ExtendedRegEx")
            XML.Append(MetaDataKeepRevisions, "MetaDataKeepRevisions")
            XML.Append(MailServerMaxRelays, "MailServerMaxRelays")
            XML.Append(MailServerMaxRecipients, "MailServerMaxRecipients")

            XML.XMLSectionEnd("GlobalSettings")

            ' The local form goes to the same file name that LoadGlobalData reads; the remote form
            ' is handed back as text instead.
            If Not ForRemote Then
                XML.XMLWriteFile("SETTINGS.XML")
                Return ""
            Else
                Return XML.GetXML
            End If

        Catch
            Core.SystemError("SaveGlobalData", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Plain concatenation, so the result is correct only if WebServicesURL ends with "/". The
    ''' constructor default does, and LoadGlobalData adds the slash when it is missing.
    ''' </summary>
    Public Function ValidationURL() As String
        ValidationURL = WebServicesURL + "validate.aspx"
    End Function

    ''' <summary>
    ''' Builds a comma-separated list in a fixed order: built-in fields (unless JustFields), the
    ''' trigger's field names, the parent's EMAILFROMADDRESS item, organisation constants (when
    ''' IncludeConstants is set) and then action-list variables. For example, built-ins "A,B" with
    ''' trigger fields X and Y give "A,B,%X%,%Y%," before the last comma is removed.
    ''' </summary>
    Public Function AllFieldsList(Optional ByRef ThisTrigger As clsAccountTrigger = Nothing, Optional ByRef NoExtractedFields As Boolean = False, Optional ByRef JustFields As Boolean = False, Optional ByRef IncludeConstants As Boolean = False) As String
        ' ---------------------------
        '  this creates a list of all available fields
        ' ---------------------------
        Dim Count As Int16, Extracted As String, ThisOrg As clsUserOrganization, NumConstants As Int16
        Dim ListField As String

        Try

            AllFieldsList = ""
            If Not JustFields Then AllFieldsList = Core.BuiltInFields

            ' Without a trigger, the result is just the built-in fields, or "" when JustFields is
            ' set.
            If Not ThisTrigger Is Nothing Then
                If Not NoExtractedFields Then
                    ' Check if we already have fields first
                    If AllFieldsList.Length > 0 And ThisTrigger.FieldsToProcess.Count > 0 Then AllFieldsList = Core.AppendToEndIfCharMissing(AllFieldsList, ",")
                    ' The collection is walked from 1 to Count. Entries with an empty name are
                    ' skipped, and each added name is wrapped in % and followed by a comma.
                    For Count = 1 To ThisTrigger.FieldsToProcess.Count
                        If ThisTrigger.FieldsToProcess.Item(Count).Name.Length > 0 Then AllFieldsList += "%" + ThisTrigger.FieldsToProcess.Item(Count).Name + "%,"
                    Next
                End If

                ' This value is appended as it is, without % wrapping.
                ListField = ThisTrigger.Parent.Item("EMAILFROMADDRESS")
                If ListField.Length > 0 Then
                    If AllFieldsList.Length > 0 Then AllFieldsList = Core.AppendToEndIfCharMissing(AllFieldsList, ",")
                    AllFieldsList += ListField

                End If

                ' Now add the constants
                If IncludeConstants Then
                    ' The organisation is looked up by the parent's OrganizationID; if none is
                    ' found, the constants are skipped without error.
                    ThisOrg = Core.Organizations.Item(ThisTrigger.Parent.OrganizationID)
                    If Not ThisOrg Is Nothing Then
                        If AllFieldsList.Length > 0 And ThisOrg.NumConstants > 0 Then AllFieldsList = Core.AppendToEndIfCharMissing(AllFieldsList, ",")
                        ' Constants are taken by index from 1 to NumConstants, each wrapped in %
                        ' and followed by a comma; a count of zero adds nothing.
                        For Count = 1 To ThisOrg.NumConstants
                            AllFieldsList += "%" + ThisOrg.Item(Count) + "%,"
                        Next
                    End If
                End If

                ' Get the variables
                If AllFieldsList.Length > 0 Then AllFieldsList = Core.AppendToEndIfCharMissing(AllFieldsList, ",")
                ' The list built so far is passed in, and whatever the call returns is appended
                ' after the separator added above.
                AllFieldsList += ThisTrigger.ActionList.VariableNamesListWithPercents(AllFieldsList)
            End If

            ' Removes a trailing comma, for example "A,%X%," becomes "A,%X%".
            AllFieldsList = Core.RemoveEndCharIfPresent(AllFieldsList, ",")

        Catch
            ' Any failure yields an empty list rather than a partial one.
            Core.SystemError("AllFieldsList", "")
            AllFieldsList = ""
        End Try
    End Function


    ''' <summary>
    ''' Shifts by TimeZoneDifference seconds; with 3600, 10:00 UTC becomes 11:00, and a negative
    ''' value moves the date back.
    ''' </summary>
    Public Function LocalDate(UTCDate As Date) As Date
        ' ------------------------------
        '  Take a date from UTC time and convert it to the local date for the organization
        ' ------------------------------
        On Error Resume Next
        ' If AddSeconds throws because the result falls outside the Date range, On Error Resume
        ' Next skips the assignment and the function returns the default Date.
        LocalDate = UTCDate.AddSeconds(TimeZoneDifference)
    End Function


    ' -------------------------------
    '  Constructor
    ' -------------------------------
    Public Sub New()

        ' ---------------------------------
        '  This is the master encryption password - it can not be changed (it's used to encode critical data in the data file)
        ' ---------------------------------
        Core.EncryptPassword = "ENCRYPTION_PASSWORD_PLACEHOLDER"

        ' ---------------------------------
        '  Default values
        '
        ' ---------------------------------

        ' Outgoing email
        MailServerSmartHostPort = 25
        ' OutgoingSendType is not stored in the settings XML, so this default of 0 persists unless
        ' it is set elsewhere.
        OutgoingSendType = 0
        ' AdminEmail has not been assigned at this point, so this copies whatever the field holds
        ' during construction, not a loaded address.
        DefaultFromAddress = AdminEmail
        ValidateOutgoing = False
        SendDailyLogToAdmin = False
        MailServerOutgoingSendClient = True


        MailServerListenIncoming = False
        MailServerPort = 25
        MailServerIMAPPort = 143
        MailServerPOP3Port = 110
        MailServerPortSSL = 465
        ' The relay list is separated by semicolons and uses * as a wildcard in address patterns.
        MailServerRelayIP = "127.0.0.1;192.168.0.*;10.*"
        MailServerRequireAuthentication = False
        MailServerAutoWhiteList = True
        MailServerAutoWhiteListUsers = True

        MailServerSpamMove = True
        MailServerSpam = True
        MailServerSpamAutoIndex = False
        MailServerSpamDeleteDays = 30
        MailServerSpamRefuseScore = 9
        MailServerSpamScore = 6
        MailServerSpamHTMLBlank = 4
        MailServerSpamHTMLDiff = 2
        MailServerSpamScoreInSubject = True
        MailServerRejectNoMX = True
        ' Lookup lists are given as a semicolon-separated string, in the same style as the relay
        ' list.
        MailServerRBLList = "bl.spamcop.net;zen.spamhaus.org"
        MailServerUseRBL = True
        ' This default lies inside the 1..50000 range that LoadGlobalData enforces.
        MailServerMaxMessageSize = 5000
        MailServerMaxRelays = 500
        MailServerMaxRecipients = 100

        ExtendedRegEx = True

        Themes = False

        ' LogLevel 2 corresponds to the medium level in the scale listed below.
        LogLevel = 2
        '2=L2 - Medium
        '3=L3 - High - verbose giving all
        '4=L4 - High threaded
        '5=L5 - Diagnostic

        Archive = False
        ' ArchiveDays has effect only when Archive is switched on; it defaults to off.
        ArchiveDays = 365

        DeleteLog = True
        DeleteLogDays = 90

        ' These values are not persisted by this class, so they are the working values unless
        ' assigned from outside.
        IMAPMessagesPerRun = 100
        IMAPMessagesPerCycle = 25

        ' InitSettings later reads WebAccessPort from the registry with its own default of 8005.
        ' Once the settings key is open, a missing value gives 8005, and 8855 survives only if
        ' InitSettings fails first.
        WebAccessPort = 8855

        ' SSL Connectivity Settings
        SSLCertStore = "MY"
        SSLCertSubject = "CN=Email2DB,O=Seldelio Software Ltd"

        ' Get the translation URL
        PSLTranslateURL = "https://translate.vendor.example/translationservices.asmx/"

        ' The default already ends with "/", so ValidationURL works before any settings are
        ' loaded.
        WebServicesURL = "http://localhost/Email2DB/"

        ' Opens the settings key read-only in the native registry view; the result is Nothing if
        ' the key is absent.
        Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + "LorlaRo" + "\\" + "Email2DB" + "\\" + "3" + "\\" + "Settings")
        If Registry Is Nothing Then
            ' If the key exists only in the 32-bit redirected view, Core.WOW64 records that node.
            ' The next key is then opened in the same view.
            Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + "Wow6432Node" + "\\" + "LorlaRo" + "\\" + "Email2DB" + "\\" + "3" + "\\" + "Settings")
            If Not Registry Is Nothing Then Core.WOW64 = "Wow6432Node\\"
        End If

        ' Core.WOW64 is set only by the fallback branch above, so this second key is looked up in
        ' whichever view held the settings key.
        PTLRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + "" + Core.WOW64 + "" + "" + "LICENSES" + "\" + "123-198920-19924")

        ' This must follow the two OpenSubKey calls, since InitSettings reads from both keys.
        InitSettings()

        ' These shared Core tables are filled here, so they are ready once any settings object has
        ' been built.
        Core.LoadReservedWords()
        Core.LoadOutlookContactFields()
        Core.LoadFixedFieldReplacements()

        ' Colours for the script editor's syntax highlighting are given as named colours, one per
        ' script element type.
        Core.SyntaxColor.IfBlock = "DarkRed"
        Core.SyntaxColor.IfOperator = "Magenta"
        Core.SyntaxColor.IfVar = "DarkBlue"
        Core.SyntaxColor.ConditionScript = "FireBrick"
        Core.SyntaxColor.Label = "DarkMagenta"
        Core.SyntaxColor.Param1 = "MediumBlue"
        Core.SyntaxColor.Param2 = "DodgerBlue"
        Core.SyntaxColor.Param3 = "MediumPurple"
        Core.SyntaxColor.Comment = "DarkGreen"
        Core.SyntaxColor.AssignToColor = "DimGray"

    End Sub

End Class
