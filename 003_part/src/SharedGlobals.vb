Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.Win32
Imports Chilkat
Imports System.Web.Mail
Imports nsoftware

''' <summary>
''' Class contains shared functions and variables
''' 
''' </summary>
''' <remarks></remarks>
Public Module SharedGlobals


    ''' <summary>
    ''' 
    ''' This structure holds current system session data
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Structure structCurrentSession

        ''' <summary>
        ''' Holds one user's session state. DBType, DBServerType, DBConnectionString, Email2DBURL
        ''' and Skin have the same names as module-level settings that InitSettings fills, so a
        ''' session can keep its own copy of them.
        ''' </summary>
        Dim UserName As String
        Dim Password As String
        Dim CurrentAccountID As String
        Dim CurrentRecordNo As Integer
        Dim CurrentTriggerID As String
        Dim CurrentFolderID As String
        Dim CurrentSearchText As String
        Dim CurrentFolderIsSentItems As Boolean
        Dim MatchesOnly As Boolean
        Dim ErrorsOnly As Boolean
        Dim ThisUser As clsUser
        Dim ThisOrg As clsUserOrganization
        Dim DBAccounts As COLAccounts
        Dim DBFolders As COLFolders
        Dim DBType As String
        ''' <summary>
        ''' Uses the same coding as the module-level DBServerType: 99 selects the SQLite files and
        ''' any other value selects SQL Server.
        ''' </summary>
        Dim DBServerType As Integer
        Dim DBConnectionString As String
        Dim Email2DBURL As String
        Dim ShowPreview As Boolean
        Dim Skin As String

    End Structure

    ''' <summary>
    ''' This structure holds text labels
    ''' </summary>
    ''' <remarks></remarks>
    Structure structTextLabels

        ''' <summary>
        ''' SetTextLabels sets every field to a built-in default first. When a language XML file
        ''' loads, it then overrides the field from a matching tag and HTML-escapes it.
        ''' </summary>
        Dim PageTitle As String
        Dim PageHeader As String
        Dim ResponseAccepted As String
        Dim ResponseNotAccepted As String
        Dim ButtonAccept As String
        Dim ButtonNotAccept As String
        Dim TestResponse As String
        Dim InputInvalidEmail As String
        Dim InputInvalid As String
        Dim InputInvalidRange As String
        Dim InputInvalidOption As String
        Dim MessageNotWaitingForValidation As String

    End Structure

    ' Webaccess configured registry values
    Public WebAccessDNS As String = "127.0.0.1"
    Public WebAccessPort As Integer = 8005
    Public Email2DBURL As String = "https://127.0.0.1:8005"
    ''' <summary>
    ''' Every field stays Nothing until SetTextLabels runs. InitSettings calls it only when
    ''' JustGetRegistry is False.
    ''' </summary>
    Public TextLabels As structTextLabels

    Public DDFPath As String = ""       'path to Email2DB database files
    Public AppPath As String = ""      'path to Email2DB program files
    ''' <summary>
    ''' InitSettings maps "NONE", which is also the default for a missing registry value, to
    ''' DBServerType 99. Any other text maps to 0.
    ''' </summary>
    Public DBType As String = "NONE"    'database type NONE, SQLITE, SQL
    ''' <summary>
    ''' Every data helper in this module branches on this value. 99 builds SQLite connections and
    ''' anything else builds SqlConnection objects.
    ''' </summary>
    Public DBServerType As Integer = 0  ' As Integer - 0=SQL 99=SQLite
    Public DBConnectionString As String = "" 'connection string to message store db
    ''' <summary>
    ''' Always points to a SQLite file under DDFPath, even when the main store is SQL Server.
    ''' </summary>
    Public DBConnectionStringLog As String = "" 'connection string to pending error message store db
    ''' <summary>
    ''' On SQL Server this is the same string as DBConnectionString. On SQLite it points to its own
    ''' EdgeQueue.db3 file.
    ''' </summary>
    Public DBConnectionStringEdge As String = "" 'connection string to Edge Queue db
    ''' <summary>
    ''' The Meta* functions, GetMetaDataRow and GetMetaDataTable read through this.
    ''' MetaGetFoldersXML is the exception: it reads Folders from the message store instead.
    ''' </summary>
    Public MetaDataConnectionString As String = "" 'connection string to metadata db
    Public AppTitle As String = "Email2DB"
    Public Skin As String = ""
    Public RegisteredUser As String = ""
    Public RegisteredSerial As String = ""
    ''' <summary>
    ''' InitSettings sets this to the lowercased, URL-encoded base64 MD5 of RegisteredSerial. With
    ''' no serial, it uses a fixed literal encoded the same way.
    ''' </summary>
    Public RegisteredSerialHash As String = ""
    ''' <summary>
    ''' Functions here record failures in this field instead of throwing and return Nothing, False
    ''' or an empty string. No shown code resets it on success, so it can hold text from an earlier
    ''' call.
    ''' </summary>
    Public LastError As String = ""
    ''' <summary>
    ''' If this is left empty, SetTextLabels uses Lang as the file name. If it is set, it is treated
    ''' as a base name under RootPath &amp; "Strings\". Either way, SetTextLabels overwrites it with
    ''' the full path it built.
    ''' </summary>
    Public StringFile As String = ""        ' set to path to Xml strings file
    ''' <summary>
    ''' Must already end with a path separator, because "Strings\" is appended directly. An empty
    ''' value makes SetTextLabels keep the built-in labels.
    ''' </summary>
    Public RootPath As String = ""          ' set to root path for web respources folder
    Public Lang As String = "en"            ' lang for string xml file
    ''' <summary>
    ''' Holds the raw text of the strings file that LangTag searches. It stays empty when the file
    ''' is missing or unreadable.
    ''' </summary>
    Public LangXML As String = ""           ' xml for strings file
    ''' <summary>
    ''' When the registry flag is set, InitSettings also switches AppTitle to the hosted title.
    ''' LangTag substitutes AppTitle for %apptitle%.
    ''' </summary>
    Public Hosted As Boolean = False        ' auto-hosted edition

    ' final message blob storage (Distribution Outputs)
    Public MessageStoreAzure As Boolean = False     ' set to true to store Distribution output messages in Azure Blob Storage
    ''' <summary>
    ''' GetMessageBlob uses this account and MessageStoreAzureKey to fetch message bodies kept as
    ''' blobs. InitSettings fills both from the registry.
    ''' </summary>
    Public MessageStoreAzureAccount As String = ""
    Public MessageStoreAzureKey As String = ""


    ''' <summary>
    ''' Return a unique key string
    ''' 
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function UniqueKey() As String

        ' Any runtime error is skipped. A failing step leaves its variable at its previous value
        ' instead of aborting the key.
        On Error Resume Next

        Dim strKey As String
        Dim strD As String
        Dim strT As String
        Dim myintR As Integer
        Dim myintT As Integer

        ' Reseeds Rnd from the system timer so successive calls do not repeat the same sequence.
        Randomize()

        ' Draws a number from 1 to 65535 and renders it as exactly 4 hex digits. For example, 300
        ' gives Hex "12C", which is padded to "012C".
        myintR = Int(65535 * Rnd() + 1)
        strD = Right("0000" & Hex(myintR), 4)

        ' Takes the last four digits of Timer with its decimal point removed. Timer 45296.789
        ' becomes "45296789", then "6789". Val drops leading zeros, so the next line pads the
        ' result back to 4 characters.
        strT = Val(Right(Replace(Timer, ".", ""), 4))
        strT = Right("0000" & strT, 4)

        ' Values above 4095 are cut to their first three digits so the hex stays at most 3
        ' characters. 6789 becomes 678, which is Hex "2A6". Values up to 4095 are kept, which
        ' gives at most "FFF".
        myintT = Val(Mid(strT, 1, 4))
        If myintT > 4095 Then
            myintT = Val(Mid(strT, 1, 3))
        End If
        ' This part is not padded, so it is 1 to 3 hex digits long.
        strT = Hex(myintT)

        ' Adds the zero-based day of the year in hex, padded to 3 characters. The first day gives
        ' "000" and day 364 gives "16C".
        strKey = "000" & Hex(DateDiff("d", DateSerial(Year(Now), 1, 1), Now.Date))
        strKey = Right(strKey, 3)

        ' Joins random (4), time (1 to 3) and day (3) parts, so the key is 8 to 10 uppercase hex
        ' characters.
        UniqueKey = strD & strT & strKey

    End Function

    ''' <summary>
    ''' Return MD5 hash value for string
    ''' 
    ''' </summary>
    ''' <param name="strData">Clear text string</param>
    ''' <param name="Encoding">String "Base64" or "hex"</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function MD5Hash(ByVal strData As String, Optional ByVal Encoding As String = "Base64") As String

        ' The string is hashed as UTF-8 bytes. Non-ASCII text therefore hashes the same way no
        ' matter what the platform's default code page is.
        Dim bytValue() As Byte
        Dim bytHash() As Byte
        Dim MD5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim strResult As String

        bytValue = System.Text.Encoding.UTF8.GetBytes(strData)
        bytHash = MD5Obj.ComputeHash(bytValue)

        MD5Obj = Nothing

        ' The encoding choice is case-insensitive. "base64" gives a 24-character string ending in
        ' "==". Any other value gives 32 lowercase hex digits from ByteArrayToString.
        If Encoding.ToLower = "base64" Then
            strResult = Convert.ToBase64String(bytHash)
        Else
            strResult = ByteArrayToString(bytHash)
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Compare two base64 encoded strings 
    ''' </summary>
    ''' <param name="String1">string</param>
    ''' <param name="String2">string</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Function Base64Compare(ByVal String1 As String, ByVal String2 As String) As Boolean

        ' base64 seems to sometimes contain = at end
        String1 = String1.Replace("=", "")
        ' Removes every "=" from both strings, not just the padding, and then compares the trimmed
        ' results exactly and case-sensitively. For example, "abc==" equals "abc". A Nothing
        ' argument raises NullReferenceException from Replace.
        String2 = String2.Replace("=", "")

        If String1.Trim = String2.Trim Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Convert byte array to string
    ''' 
    ''' </summary>
    ''' <param name="arrInput">Byte array</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String

        ' Writes two hex digits per byte. For example, byte 171 becomes "AB" here and then "ab"
        ' after the final ToLower.
        Dim sb As New System.Text.StringBuilder(arrInput.Length)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower

    End Function


    ''' <summary>
    ''' Read settings from Registry
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function InitSettings(Optional ByVal JustGetRegistry As Boolean = False) As Boolean

        ' Any runtime error, such as a non-numeric WebAccessPort or a missing connection value
        ' reaching .Length, jumps to LocalError. LocalError stores the message in LastError and
        ' returns False.
        On Error GoTo LocalError

        Dim RegKey As RegistryKey = Nothing
        Dim RegKeyUserInfo As RegistryKey = Nothing
        Dim WOWPath As String = ""
        Dim UserInfoPath As String = ""
        Dim ts As DataTable
        Dim DDLFileName As String

        ' get base registry key
        RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\LorlaRo\\Email2DB\\3\\Settings")
        ' Tries the native registry view first. The Wow6432Node path is only consulted when this
        ' key is missing.
        If RegKey Is Nothing Then

            ' failed - try the 32-bit registry view
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\LorlaRo\\Email2DB\\3\\Settings")
            If Not RegKey Is Nothing Then
                ' Records that the settings came from the 32-bit registry view.
                WOWPath = "Wow6432Node\\"
            End If

        End If

        If Not RegKey Is Nothing Then

            ' database type
            DBType = RegKey.GetValue("DBType", "NONE")
            ' DBType NONE means the SQLite file databases are in use. Any other text means SQL
            ' Server connection strings are read from the registry.
            If DBType = "NONE" Then
                DBServerType = 99
            Else
                DBServerType = 0
            End If

            DDFPath = RegKey.GetValue("DDFPath", "")
            AppPath = RegKey.GetValue("RootPath", "")
            ' Falls back to a fixed install folder and then makes sure AppPath ends in a
            ' backslash. DDFPath only gets one when it is non-empty, so an empty DDFPath stays
            ' empty and fails the final check.
            If AppPath.Length = 0 Then AppPath = "C:\Program Files\Email2DBV3\"
            If Right(AppPath, 1) <> "\" Then AppPath = AppPath & "\"
            If DDFPath.Length > 0 Then If Right(DDFPath, 1) <> "\" Then DDFPath = DDFPath & "\"

            If DBServerType = 0 Then

                ' The stored value may contain an "{enc:...}" segment. DecodedConnectionString
                ' replaces that segment before the keyword cleanup below.
                DBConnectionString = RegKey.GetValue("DBConnection")
                DBConnectionString = DecodedConnectionString(DBConnectionString)

                ' SqlConnection rejects OLE DB keywords such as Provider. These exact,
                ' case-sensitive substrings are removed. For example,
                ' "Provider=SQLNCLI11;Server=s;" becomes "Server=s;".
                DBConnectionString = Replace(DBConnectionString, "Provider=SQLNCLI;", "")
                DBConnectionString = Replace(DBConnectionString, "Provider=SQLNCLI10;", "")
                DBConnectionString = Replace(DBConnectionString, "Provider=SQLNCLI11;", "")
                DBConnectionString = Replace(DBConnectionString, "Provider=SQLOLEDB;", "")
                DBConnectionString = Replace(DBConnectionString, "DataTypeCompatibility=80;", "")
                ' On SQL Server the edge queue shares the message store connection. Only the
                ' SQLite branch gives it its own file.
                DBConnectionStringEdge = DBConnectionString

                ' The metadata connection goes through the same decoding and keyword stripping as
                ' the message store string.
                MetaDataConnectionString = RegKey.GetValue("DBConnectionMetaData")
                MetaDataConnectionString = DecodedConnectionString(MetaDataConnectionString)
                MetaDataConnectionString = Replace(MetaDataConnectionString, "Provider=SQLNCLI;", "")
                MetaDataConnectionString = Replace(MetaDataConnectionString, "Provider=SQLNCLI10;", "")
                MetaDataConnectionString = Replace(MetaDataConnectionString, "Provider=SQLNCLI11;", "")
                MetaDataConnectionString = Replace(MetaDataConnectionString, "Provider=SQLOLEDB;", "")
                MetaDataConnectionString = Replace(MetaDataConnectionString, "DataTypeCompatibility=80;", "")

            Else

                ' SQLite
                DBConnectionString = "Data Source=" & Replace(DDFPath, "\", "\\") & "MessageStore.db3"
                DBConnectionStringEdge = "Data Source=" & Replace(DDFPath, "\", "\\") & "EdgeQueue.db3"
                MetaDataConnectionString = "Data Source=" & Replace(DDFPath, "\", "\\") & "MetaData.db3"

            End If

            ' The pending-error log is always a SQLite file under DDFPath, whatever DBType is.
            DBConnectionStringLog = "Data Source=" & Replace(DDFPath, "\", "\\") & "MessageLogPending.db3"

            RegisteredUser = RegKey.GetValue("RegisteredUser", "")
            RegisteredSerial = RegKey.GetValue("SerialNumber", "")

            ' Keeps only the text before the first comma. For example, in "ABC123,X" the 0-based
            ' IndexOf is 6, and Mid(…,1,6) gives "ABC123". A comma in the first position gives
            ' IndexOf 0, so nothing is cut.
            If RegisteredSerial.IndexOf(",") > 0 Then
                RegisteredSerial = Mid(RegisteredSerial, 1, RegisteredSerial.IndexOf(","))
            End If

            WebAccessDNS = RegKey.GetValue("WebAccessDNS", "127.0.0.1")
            ' CInt throws on a non-numeric value, which sends control to LocalError and makes
            ' InitSettings return False.
            WebAccessPort = CInt(RegKey.GetValue("WebAccessPort", "8005"))
            ' The registry value is converted to Boolean by Visual Basic's implicit conversion. A
            ' value that cannot convert raises an error that LocalError handles.
            Hosted = RegKey.GetValue("HostedEdition", False)
            If Hosted Then AppTitle = "Email2Cloud"
            Email2DBURL = "https://" & WebAccessDNS & ":" & WebAccessPort

            If RegisteredSerial.Length > 0 Then
                ' The base64 MD5 is URL-encoded and then lowercased. Lowercasing changes both the
                ' base64 letters and the percent escapes, so comparisons must apply the same
                ' steps.
                RegisteredSerialHash = HttpUtility.UrlEncode(MD5Hash(RegisteredSerial, "Base64")).ToLower
            Else
                RegisteredSerialHash = HttpUtility.UrlEncode("Ugno57a6A6QvA/4S6AkqbA==").ToLower
            End If

            ' final message blob storage (Distribution Outputs)
            MessageStoreAzure = RegKey.GetValue("MessageStoreAzure", False)
            MessageStoreAzureAccount = RegKey.GetValue("MessageStoreAzureAccount", "")
            MessageStoreAzureKey = RegKey.GetValue("MessageStoreAzureKey", "")

            ' Callers that only need connection and path settings pass True and skip reading the
            ' strings file. RootPath must be set before this call for XML labels to load.
            If Not JustGetRegistry Then

                SetTextLabels()

            End If

            ' Success needs both values. A SQLite connection string is never empty because of its
            ' "Data Source=" prefix, so on SQLite the result depends only on DDFPath.
            If DDFPath.Length > 0 And DBConnectionString.Length > 0 Then

                Return True

            Else

                LastError = "Connection string not in registry"
                Return False

            End If

        Else

            LastError = AppTitle & " is not configured."
            Return False

        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        ' The assignment converts 0 to False, so failures always surface as a False return.
        InitSettings = 0
        Resume LocalExit

    End Function

    ''' <summary>
    ''' Built-in defaults are assigned first so every label has text even when no strings file
    ''' exists. Errors are skipped, leaving whatever was assigned before the failure.
    ''' </summary>
    Private Sub SetTextLabels()

        ' set text for inpage labels

        On Error Resume Next

        ' set default values
        TextLabels.PageTitle = "Email2DB Validate Message"
        TextLabels.PageHeader = "Validate Email2DB Message"
        TextLabels.ButtonAccept = "Accept"
        TextLabels.ButtonNotAccept = "Do Not Accept"
        TextLabels.ResponseAccepted = "Validation complete. Thank you for validating the message. You accepted the message."
        TextLabels.ResponseNotAccepted = "Validation complete. Thank you for validating the message. You did not accept the message."
        TextLabels.TestResponse = "Validation Response Page Test Successful."
        TextLabels.InputInvalidEmail = "The Email Address you have entered is not valid."
        TextLabels.InputInvalid = "The data that you have entered is not valid."
        TextLabels.InputInvalidRange = "The data must be in the range {minvalue} to {maxvalue}"
        TextLabels.InputInvalidOption = "Please select a value."
        TextLabels.MessageNotWaitingForValidation = "Message does not exist or is not waiting for validation."

        ' set from xml string file
        If RootPath.Length = 0 Then Exit Sub

        ' For example, RootPath "C:\web\" with Lang "en" gives "C:\web\Strings\en.xml". A preset
        ' StringFile of "fr" gives "C:\web\Strings\fr.xml".
        If StringFile.Length = 0 Then
            StringFile = RootPath & "Strings\" & Lang & ".xml"
        Else
            StringFile = RootPath & "Strings\" & StringFile & ".xml"
        End If

        ' ReadTextFile returns an empty string for a missing or unreadable file. The labels then
        ' keep their defaults and are not escaped.
        LangXML = ReadTextFile(StringFile)
        If LangXML.Length > 0 Then

            ' Each LangTag call passes in the current default, so a missing or empty tag leaves
            ' that label unchanged.
            TextLabels.PageTitle = LangTag("pagetitle", TextLabels.PageTitle)
            TextLabels.PageHeader = LangTag("pageheader", TextLabels.PageHeader)
            TextLabels.ButtonAccept = LangTag("buttonaccept", TextLabels.ButtonAccept)
            TextLabels.ButtonNotAccept = LangTag("buttonnotaccept", TextLabels.ButtonNotAccept)
            TextLabels.ResponseAccepted = LangTag("responseaccepted", TextLabels.ResponseAccepted)
            TextLabels.ResponseNotAccepted = LangTag("responsenotaccepted", TextLabels.ResponseNotAccepted)
            TextLabels.TestResponse = LangTag("testresponse", TextLabels.TestResponse)
            TextLabels.InputInvalid = LangTag("inputinvalid", TextLabels.InputInvalid)
            TextLabels.InputInvalidEmail = LangTag("inputinvalidemail", TextLabels.InputInvalidEmail)
            TextLabels.InputInvalidOption = LangTag("inputinvalidoption", TextLabels.InputInvalidOption)
            TextLabels.InputInvalidRange = LangTag("inputinvalidrange", TextLabels.InputInvalidRange)
            TextLabels.MessageNotWaitingForValidation = LangTag("notwaiting", TextLabels.MessageNotWaitingForValidation)

            ' escape for html
            TextLabels.ButtonAccept = HEsc(TextLabels.ButtonAccept)
            TextLabels.ButtonNotAccept = HEsc(TextLabels.ButtonNotAccept)
            TextLabels.InputInvalid = HEsc(TextLabels.InputInvalid)
            TextLabels.InputInvalidEmail = HEsc(TextLabels.InputInvalidEmail)
            TextLabels.InputInvalidOption = HEsc(TextLabels.InputInvalidOption)
            TextLabels.InputInvalidRange = HEsc(TextLabels.InputInvalidRange)
            TextLabels.PageTitle = HEsc(TextLabels.PageTitle)
            TextLabels.PageHeader = HEsc(TextLabels.PageHeader)
            TextLabels.ResponseAccepted = HEsc(TextLabels.ResponseAccepted)
            TextLabels.ResponseNotAccepted = HEsc(TextLabels.ResponseNotAccepted)
            TextLabels.TestResponse = HEsc(TextLabels.TestResponse)
            TextLabels.MessageNotWaitingForValidation = HEsc(TextLabels.MessageNotWaitingForValidation)

        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string both for a missing file and for any read failure. Callers cannot
    ''' tell these two cases apart.
    ''' </summary>
    Private Function ReadTextFile(ByVal FileName As String) As String

        Dim strContent As String = ""

        Try

            If My.Computer.FileSystem.FileExists(FileName) Then
                strContent = My.Computer.FileSystem.ReadAllText(FileName)
            End If

            Return strContent

        Catch

            Return ""

        End Try

    End Function

    Private Function LangTag(ByVal TagName As String, ByVal DefaultText As String) As String

        Dim intPosStart As Integer
        Dim intPosEnd As Integer
        Dim strValue As String

        Try

            ' Finds the first occurrence of the literal opening tag, ignoring case. A tag written
            ' with attributes or spaces inside the brackets is not found, so the default is used.
            intPosStart = InStr(LangXML, "<" & TagName & ">", CompareMethod.Text)
            If intPosStart > 0 Then
                ' The closing tag is searched from the opening tag's position onward, so an
                ' earlier stray closing tag does not match.
                intPosEnd = InStr(intPosStart, LangXML, "</" & TagName & ">", CompareMethod.Text)
                If intPosEnd > intPosStart Then
                    ' The offset skips "<", the name and ">". For "<x><pagetitle>Hi</pagetitle>",
                    ' the opening tag starts at 4, the value starts at 15 and the closing tag is
                    ' at 17, so the length is 17 - 15 = 2 and the value is "Hi".
                    Dim intTagOffset As Integer = TagName.Length + 2
                    If intPosEnd - (intPosStart + intTagOffset) > 0 Then
                        strValue = Mid(LangXML, intPosStart + intTagOffset, intPosEnd - (intPosStart + intTagOffset)).Trim
                    Else
                        strValue = ""
                    End If
                    If strValue.Length > 0 Then

                        ' replace keywords
                        strValue = Replace(strValue, "%apptitle%", AppTitle)

                        ' unescape for xml
                        strValue = Replace(strValue, "&lt;", "<")
                        ' Only &lt; and &gt; are turned back into characters. Other entities such
                        ' as &amp; pass through as written.
                        strValue = Replace(strValue, "&gt;", ">")

                    End If
                    ' A value that is empty after trimming falls back to the default instead of
                    ' blanking the label.
                    If strValue.Length = 0 Then strValue = DefaultText
                Else
                    strValue = DefaultText
                End If
            Else
                strValue = DefaultText
            End If

        Catch

            strValue = DefaultText

        End Try

        Return strValue

    End Function

    ''' <summary>
    ''' Replaces double quotes and apostrophes with entities so the text can sit inside an HTML
    ''' attribute value. For example, Don't becomes Don&amp;#39;t. Characters such as &lt;, &gt; and
    ''' &amp; are left as they are, and a Nothing input comes back as an empty string.
    ''' </summary>
    Private Function HEsc(ByVal Text As String) As String
        ' Escape output text for htmlcontrols
        On Error GoTo LocalExit
        Dim Chk As String
        If Text Is Nothing Then Text = ""
        Chk = Text.Replace("""", "&quot;")
        Return Chk.Replace("'", "&#39;")
LocalExit:
        Return Text
    End Function

    ''' <summary>
    ''' Reads the account row and its triggers from the metadata database with two separate queries.
    ''' It returns Nothing when the account is absent or either step fails, and sets LastError when
    ''' the failure is an error.
    ''' </summary>
    Public Function MetaGetAccount(ByVal AccountID As String) As clsAccount

        On Error GoTo LocalError

        Dim dr As DataRow
        Dim strXML As String
        Dim dt As DataTable

        ' Use this to return just the meta data for a single account object and all sub-objects

        dr = GetMetaDataRow("SELECT * FROM Accounts WHERE AccountID=" & FormatSQLFieldValue(AccountID))
        ' GetMetaDataRow also returns Nothing on a database error, so "not found" and "failed"
        ' look the same here unless LastError is checked.
        If Not dr Is Nothing Then

            ' got account parent object
            Dim ThisAccount As New clsAccount
            ThisAccount.XML = dr("XML").ToString

            ' now get trigger sub objects
            dt = GetMetaDataTable("SELECT * FROM Triggers WHERE AccountID=" & FormatSQLFieldValue(AccountID) & " ORDER BY OrderBy")
            ' Trigger rows are added in OrderBy order. A failed trigger query returns Nothing, and
            ' the account is still returned without triggers.
            If Not dt Is Nothing Then
                For Each dr In dt.Rows
                    Dim ThisT As New clsAccountTrigger
                    ThisT.XML = dr("XML")
                    ThisAccount.Triggers.Add(ThisT)
                Next
            End If

            Return ThisAccount

        End If

        ' on error return nothing
        Return Nothing

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return Nothing

    End Function

    ''' <summary>
    ''' Return list of metadata user objects
    ''' 
    ''' Returns XML string
    ''' 
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    ''' 
    Public Function MetaGetAccountsXML(ByVal OrganizationID As String, Optional ByVal IncludeTriggers As Boolean = True) As String

        Dim strXML As String
        Dim ts As DataTable
        Dim strDataXML As String
        Dim objXML As New clsXML
        Dim dr As DataRow
        Dim dt As DataTable

        On Error GoTo LocalError

        ' Accounts are ordered by OrderBy. If the query fails, no Accounts section is written and
        ' the function returns whatever objXML holds when empty.
        ts = GetMetaDataTable("SELECT * FROM Accounts WHERE OrganizationID=" & FormatSQLFieldValue(OrganizationID) & " ORDER BY OrderBy")
        If Not ts Is Nothing Then

            objXML.XMLSectionStart("Accounts")

            For Each dr In ts.Rows

                ' With triggers included, every "<Account>" and "</Account>" is removed from the
                ' stored XML and re-emitted through objXML, so that a Triggers section can be
                ' nested inside. For example, "<Account><Name>A</Name></Account>" ends up as an
                ' Account section holding Name and then Triggers.
                If IncludeTriggers Then
                    strDataXML = dr("XML")
                    strDataXML = Replace(strDataXML, "<Account>", "")
                    strDataXML = Replace(strDataXML, "</Account>", "")

                    objXML.XMLSectionStart("Account")
                    objXML.AppendXML(strDataXML, "")

                    ' include triggers
                    objXML.XMLSectionStart("Triggers")
                    ' Runs one extra trigger query per account row. A trigger query failure
                    ' contributes an empty string instead of stopping the account list.
                    objXML.AppendXML(MetaGetTriggersXML(dr("AccountID")), "")
                    objXML.XMLSectionEnd("Triggers")

                    objXML.XMLSectionEnd("Account")

                Else

                    ' Without triggers, the stored account XML is copied unchanged.
                    objXML.AppendXML(dr("XML"), "")

                End If

            Next

            objXML.XMLSectionEnd("Accounts")

        End If

        Return objXML.GetXML

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return ""

    End Function

    ''' <summary>
    ''' Return list of metadata user objects
    ''' 
    ''' Returns XML string
    ''' 
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    ''' 
    Public Function MetaGetUsersXML(ByVal OrganizationID As String) As String

        Dim strXML As String
        Dim ts As DataTable
        Dim strDataXML As String
        Dim objXML As New clsXML
        Dim dr As DataRow
        Dim dt As DataTable
        Dim colU As New COLUsers

        On Error GoTo LocalError

        ' Users are ordered by UserName, and each stored XML fragment is appended unchanged inside
        ' one Users section.
        ts = GetMetaDataTable("SELECT * FROM Users WHERE OrganizationID=" & FormatSQLFieldValue(OrganizationID) & " ORDER BY UserName")
        If Not ts Is Nothing Then

            objXML.XMLSectionStart("Users")

            For Each dr In ts.Rows
                objXML.AppendXML(dr("XML"), "")
            Next

            objXML.XMLSectionEnd("Users")

        End If

        Return objXML.GetXML

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return ""

    End Function

    Public Function MetaGetTriggersXML(ByVal AccountID As String) As String

        ' return metadata trigger object list

        Dim ts As DataTable
        Dim strXML As String
        Dim dr As DataRow

        On Error GoTo LocalError

        ' Fragments are concatenated in OrderBy order with no wrapping element. Callers such as
        ' MetaGetAccountsXML supply the Triggers section. No rows or an error gives an empty
        ' string.
        ts = GetMetaDataTable("SELECT * FROM Triggers WHERE AccountID=" & FormatSQLFieldValue(AccountID) & " ORDER By OrderBy")
        strXML = ""
        If Not ts Is Nothing Then
            For Each dr In ts.Rows
                strXML = strXML & dr("XML")
            Next
        End If

        Return strXML

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return ""

    End Function

    Public Function MetaGetFoldersXML(ByVal ForUser As clsUser) As String

        Dim ts As DataTable
        Dim objXML As New clsXML
        Dim dr As DataRow

        On Error GoTo LocalError

        ' Folders come from the message store connection (DBConnectionString), not from the
        ' metadata database. A Nothing ForUser raises an error that leads to an empty result.
        ts = GetMessageStoreDataTable("SELECT * FROM Folders WHERE OrganizationID=" & FormatSQLFieldValue(ForUser.OrganizationID) & " ORDER By OrderBy")
        objXML.XMLSectionStart("Folders")
        ' If the query fails, ts is Nothing and the loop raises an error, which makes the function
        ' return an empty string.
        For Each dr In ts.Rows
            objXML.XMLSectionStart("Folder")
            objXML.Append(dr("FolderID"), "ID")
            objXML.Append(dr("FolderName"), "Name")
            ' Parent, AccountID and UserID are trimmed of surrounding spaces. ID, Name and Email
            ' are written as stored.
            objXML.Append(Trim(dr("Parent")), "Parent")
            objXML.Append(Trim(dr("AccountID")), "AccountID")
            objXML.Append(Trim(dr("UserID")), "UserID")
            objXML.Append(dr("Email"), "Email")
            objXML.XMLSectionEnd("Folder")
        Next
        objXML.XMLSectionEnd("Folders")

        Return objXML.GetXML

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return ""

    End Function

    ''' <summary>
    ''' Reads a single folder from the metadata database. When no row matches, control falls through
    ''' and the function returns Nothing.
    ''' </summary>
    Public Function MetaGetFolder(ByVal FolderID As String) As clsUserFolder

        On Error GoTo LocalError

        Dim dr As DataRow
        dr = GetMetaDataRow("SELECT * FROM Folders WHERE FolderID=" & FormatSQLFieldValue(FolderID))
        If Not dr Is Nothing Then
            Dim ThisFolder As New clsUserFolder
            ThisFolder.XML = dr("XML").ToString
            Return ThisFolder
        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the user with its organization attached only when one of the password checks below
    ''' passes. It returns Nothing for an unknown name, a mismatch or an error.
    ''' </summary>
    Public Function MetaGetUser(ByVal UserName As String, ByVal Password As String) As clsUser

        ' return user obj if supplied name and password match

        On Error GoTo LocalError

        Dim ok As Boolean = False
        Dim dr As DataRow
        dr = GetMetaDataRow("SELECT Users.XML,Organizations.Name,Organizations.XML As OrgXML FROM Users INNER JOIN Organizations ON Users.OrganizationID = Organizations.ID WHERE Users.UserName=" & FormatSQLFieldValue(UserName))
        If Not dr Is Nothing Then

            Dim ThisUser As New clsUser
            ' The join supplies both the user XML and the organization XML in one row, so one
            ' query is enough to build both objects.
            ThisUser.XML = dr("XML").ToString
            ThisUser.OrganizationName = dr("Name")

            Dim ThisOrg As New clsUserOrganization
            ThisOrg.XML = dr("OrgXML")
            ThisUser.Organization = ThisOrg

            ' check encrypted password - new - post startup conversion, passwords stored as base64 MD5 hashes
            If Password = ThisUser.Password Or Base64Compare(MD5Hash(Password, "Base64"), ThisUser.Password) Then
                ' Accepted when the supplied value equals the stored value or its base64 MD5
                ' matches the stored hash. Base64Compare ignores "=" padding.
                ok = True
            Else
                ' The third check covers a stored plaintext password with a supplied hash: the
                ' supplied text is compared against the MD5 of the stored value. It is skipped
                ' when nothing is stored.
                If ThisUser.Password.Length > 0 Then 'hosted portal crash
                    ' also try new sys password stored as plaintext - should be converted at next startup/logon
                    If Base64Compare(Password, MD5Hash(ThisUser.Password, "Base64")) Then ok = True
                End If
            End If

            If ok Then
                Return ThisUser
            Else
                Return Nothing
            End If

        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return Nothing

    End Function

    ''' <summary>
    ''' Loads a user by name with no password check. Only OrganizationName is set; unlike
    ''' MetaGetUser, no organization object is attached.
    ''' </summary>
    Public Function MetaGetUserForUsername(ByVal UserName As String) As clsUser

        On Error GoTo LocalError
        Dim dr As DataRow

        ' access the metadata database directly to get the user data for the supplied username
        dr = GetMetaDataRow("SELECT Users.XML,Organizations.Name FROM Users INNER JOIN Organizations ON Users.OrganizationID = Organizations.ID WHERE Users.UserName=" & FormatSQLFieldValue(UserName))
        If Not dr Is Nothing Then

            ' Create user object
            Dim ThisUser As New clsUser
            ThisUser.XML = dr("XML").ToString
            ThisUser.OrganizationName = dr("Name")

            Return ThisUser

        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the organization with the given ID from the first matching row, or Nothing when no
    ''' row matches or the query fails.
    ''' </summary>
    Public Function MetaGetOrganization(ByVal ID As String) As clsUserOrganization

        On Error GoTo LocalError

        Dim dr As DataRow
        dr = GetMetaDataRow("SELECT * FROM Organizations WHERE ID=" & FormatSQLFieldValue(ID))
        If Not dr Is Nothing Then
            Dim ThisOrg As New clsUserOrganization
            ThisOrg.XML = dr("XML").ToString

            Return ThisOrg
        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return Nothing

    End Function

    ''' <summary>
    ''' If several organizations share the name, only the first row the database returns is used.
    ''' </summary>
    Public Function MetaGetOrganizationByName(ByVal Name As String) As clsUserOrganization

        On Error GoTo LocalError

        Dim dr As DataRow
        dr = GetMetaDataRow("SELECT * FROM Organizations WHERE Name=" & FormatSQLFieldValue(Name))
        If Not dr Is Nothing Then
            Dim ThisOrg As New clsUserOrganization
            ThisOrg.XML = dr("XML").ToString

            Return ThisOrg
        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return Nothing

    End Function

    ''' <summary>
    ''' Despite the return type, the result is the UserID column, not a user object. An empty string
    ''' means not found or failed.
    ''' </summary>
    Public Function MetaGetUserByUserName(ByVal UserName As String) As String

        ' get user id for username

        On Error GoTo LocalError

        Dim dr As DataRow
        dr = GetMetaDataRow("SELECT UserID,UserName FROM Users WHERE UserName=" & FormatSQLFieldValue(UserName))
        If Not dr Is Nothing Then
            Return dr("UserID")
        Else
            Return ""
        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return ""

    End Function

    ''' <summary>
    ''' Returns the first matching organization's ID, or an empty string when none matches or the
    ''' lookup fails.
    ''' </summary>
    Public Function MetaGetOrganizationIDByName(ByVal Name As String) As String

        On Error GoTo LocalError

        Dim dr As DataRow
        dr = GetMetaDataRow("SELECT ID FROM Organizations WHERE Name=" & FormatSQLFieldValue(Name))
        If Not dr Is Nothing Then
            Return dr("ID")
        Else
            Return ""
        End If

LocalExit:
        Exit Function

LocalError:
        LastError = Err.Description
        Return ""

    End Function

    ''' <summary>
    ''' Opens a new connection per call. When the connection is closed, DataAdapter.Fill opens and
    ''' closes it itself, so the explicit Close only covers that state.
    ''' </summary>
    Public Function GetMetaDataRow(ByVal SQL As String) As DataRow

        ' Return first row for supplied SQL statement

        Try

            'open database
            Dim dt As New DataTable
            ' 99 means the SQLite metadata file. Any other value goes to SQL Server with the same
            ' connection string variable.
            If DBServerType = 99 Then

                Dim conn As System.Data.SQLite.SQLiteConnection
                Dim da As System.Data.SQLite.SQLiteDataAdapter

                conn = New System.Data.SQLite.SQLiteConnection(MetaDataConnectionString)

                da = New Data.SQLite.SQLiteDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            Else

                Dim conn As SqlConnection
                Dim da As SqlDataAdapter

                conn = New SqlConnection(MetaDataConnectionString)

                da = New SqlDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            End If

            ' Only the first row is returned and any others are ignored. Callers rely on Nothing
            ' meaning either no rows or an error, with LastError set only for the error.
            If dt.Rows.Count > 0 Then
                Return dt.Rows.Item(0)
            Else
                Return Nothing
            End If

        Catch

            LastError = Err.Description
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty table when nothing matches and Nothing on failure. Callers check for
    ''' Nothing before iterating.
    ''' </summary>
    Public Function GetMetaDataTable(ByVal SQL As String) As DataTable

        Try

            Dim dt As New DataTable

            If DBServerType = 99 Then

                Dim conn As System.Data.SQLite.SQLiteConnection
                Dim da As System.Data.SQLite.SQLiteDataAdapter

                conn = New System.Data.SQLite.SQLiteConnection(MetaDataConnectionString)

                da = New Data.SQLite.SQLiteDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            Else

                Dim conn As SqlConnection
                Dim da As SqlDataAdapter

                conn = New SqlConnection(MetaDataConnectionString)

                da = New SqlDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            End If

            Return dt

        Catch

            LastError = Err.Description
            Return Nothing

        End Try

    End Function



    ''' <summary>
    ''' Works the same as GetMetaDataRow but against DBConnectionString, the message store.
    ''' </summary>
    Public Function GetMessageStoreDataRow(ByVal SQL As String) As DataRow

        ' Return first row for supplied SQL statement

        Try

            'open database
            Dim dt As New DataTable
            If DBServerType = 99 Then

                Dim conn As System.Data.SQLite.SQLiteConnection
                Dim da As System.Data.SQLite.SQLiteDataAdapter

                conn = New System.Data.SQLite.SQLiteConnection(DBConnectionString)

                da = New Data.SQLite.SQLiteDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            Else

                Dim conn As SqlConnection
                Dim da As SqlDataAdapter

                conn = New SqlConnection(DBConnectionString)

                da = New SqlDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            End If

            If dt.Rows.Count > 0 Then
                Return dt.Rows.Item(0)
            Else
                Return Nothing
            End If

        Catch

            LastError = Err.Description
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the literal "OK" on success or the error description on failure, so callers compare
    ''' the result text instead of catching exceptions.
    ''' </summary>
    Public Function ExecuteMessageStoreSQL(ByVal SQL As String) As String

        ' execute SQL statement against message store db
        ' returns OK or error message

        Try

            'open database
            Dim dt As New DataTable
            ' SQLite runs the statement with ExecuteNonQuery. SQL Server uses ExecuteScalar, and
            ' its result is discarded.
            If DBServerType = 99 Then

                Dim conn As System.Data.SQLite.SQLiteConnection
                Dim cmd As System.Data.SQLite.SQLiteCommand

                conn = New System.Data.SQLite.SQLiteConnection(DBConnectionString)
                Try
                    conn.Open()
                    cmd = New System.Data.SQLite.SQLiteCommand
                    cmd.Connection = conn
                    cmd.CommandText = SQL
                    cmd.ExecuteNonQuery()
                Finally
                    ' The connection is closed even when the command fails. The exception then
                    ' reaches the outer Catch, which returns its message.
                    conn.Close()
                End Try

                Return "OK"

            Else

                Dim conn As SqlConnection
                Dim cmd As SqlCommand

                conn = New SqlConnection(DBConnectionString)
                Try
                    conn.Open()
                    cmd = New SqlCommand
                    cmd.Connection = conn
                    cmd.CommandText = SQL
                    cmd.ExecuteScalar()
                Finally
                    conn.Close()
                End Try

                Return "OK"

            End If

        Catch

            Return Err.Description

        End Try

    End Function

    ''' <summary>
    ''' Works the same as GetMetaDataTable but against the message store connection.
    ''' </summary>
    Public Function GetMessageStoreDataTable(ByVal SQL As String) As DataTable

        Try

            Dim dt As New DataTable
            If DBServerType = 99 Then

                Dim conn As System.Data.SQLite.SQLiteConnection
                Dim da As System.Data.SQLite.SQLiteDataAdapter

                conn = New System.Data.SQLite.SQLiteConnection(DBConnectionString)

                da = New Data.SQLite.SQLiteDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            Else

                Dim conn As SqlConnection
                Dim da As SqlDataAdapter

                conn = New SqlConnection(DBConnectionString)

                da = New SqlDataAdapter(SQL, conn)
                da.Fill(dt)
                conn.Close()

            End If

            Return dt

        Catch

            LastError = Err.Description
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Every failure comes back as text starting with "Error:" instead of MIME, so callers must
    ''' check that prefix.
    ''' </summary>
    Public Function GetMessageMime(ByVal Guid As String, ByVal OrgID As String, Optional ByVal RecordNo As Integer = 0) As String

        ' Get rfc822 MIME message for supplied guid
        ' Reconstruct message object from Message Store record and return mime

        Try

            Dim strHeaders As String = ""
            Dim strBodyBlob As String = ""
            Dim strBodyBlobURL As String = ""
            Dim strGuid As String

            '  get message store record for Guid
            Dim SQL As String = ""
            ' RecordNo takes precedence. Guid is only used when RecordNo is 0, and having neither
            ' is rejected.
            If Guid.Length = 0 And RecordNo = 0 Then
                Return "Error: No guid or recordno"
            Else

                If RecordNo > 0 Then
                    SQL = "SELECT * FROM MessageStore WHERE RecordNo=" & RecordNo.ToString
                Else
                    SQL = "SELECT * FROM MessageStore WHERE Guid=" & FormatSQLFieldValue(Guid)
                End If

            End If

            Dim dr As DataRow
            dr = GetMessageStoreDataRow(SQL)
            If dr Is Nothing Then
                Return "Error: Message does not exist"
            Else

                'check organization
                If dr.Item("OrganizationID") <> OrgID Then
                    ' A row belonging to a different organization is refused, so callers only get
                    ' messages for the OrgID they pass.
                    Return "Error: Invalid Organization"
                End If

                ' create new mime message object and rebuild mime message from stored components

                Dim EML As New Email
                Dim strTriggerError As String = ""
                ' A null ProcessedDate cannot convert to Date. The error lands in the Catch and
                ' yields "Error:" plus its description.
                Dim pDate As Date = dr.Item("ProcessedDate")

                Dim uenc As New System.Text.UTF8Encoding

                ' Stored headers and body are parsed together as one MIME text. Otherwise a
                ' minimal message is built from the summary columns.
                If dr.Item("HasFullBody") = True Then

                    ' use stored mime message headers and body
                    strHeaders = dr.Item("Headers")
                    ' Makes sure the headers end in a line feed so the extra vbCrLf below forms
                    ' the blank line between headers and body. For example, "Subject: x" becomes
                    ' "Subject: x\r\n\r\n" before the body. Empty headers make Mid fail and end in
                    ' the Catch.
                    If Asc(Mid(strHeaders, strHeaders.Length, 1)) <> 10 Then strHeaders = strHeaders & vbCrLf

                    EML.SetFromMimeText(strHeaders & vbCrLf & dr.Item("Body"))

                    ' check for Email2DB blob storage fields in mime
                    strBodyBlob = EML.GetHeaderField("Email2DBBlobName")
                    ' Both blob headers must be present and non-empty before the body is treated
                    ' as a pointer to blob storage.
                    strBodyBlobURL = EML.GetHeaderField("Email2DBBlobURL")

                    If Not strBodyBlob Is Nothing Then
                        If strBodyBlob.Length > 0 And strBodyBlobURL.Length > 0 Then

                            ' mime stored as Azure Blob Storage
                            Dim strResult As String
                            ' On success GetMessageBlob replaces EML's content with the blob's
                            ' MIME and returns an empty string, and the metadata headers below are
                            ' then added to that message. Any returned text is an error and is
                            ' passed back as it is.
                            strResult = GetMessageBlob(EML, strBodyBlob, strBodyBlobURL)
                            If strResult.Length > 0 Then Return strResult

                        End If
                    End If

                Else

                    ' from-to-subject-date and message body
                    strHeaders = "From: " & dr.Item("FromAddress") & vbCrLf &
                        "To: " & dr.Item("ToAddress") & vbCrLf &
                        "Subject: " & dr.Item("Subject") & vbCrLf &
                        "Date: " & Format(dr.Item("MessageDate"), "dd MMM yyyy HH:mm:ss") & vbCrLf

                    ' The placeholder body marks that only summary columns were stored for this
                    ' record.
                    EML.SetFromMimeText(strHeaders & vbCrLf & "Full body text not stored in Message Store.")

                End If

                ' Adds processing results as extra headers. Y means the flag column is True, and
                ' anything else gives N.
                EML.AddHeaderField("Email2DB-ProcessedDate", Format(pDate, "yyyy-MM-dd HH:mm:ss"))
                EML.AddHeaderField("Email2DB-TriggerMatch", IIf(dr.Item("TriggerMatch") = True, "Y", "N"))
                EML.AddHeaderField("Email2DB-TriggerSuccess", IIf(dr.Item("TriggerSuccess") = True, "Y", "N"))
                strTriggerError = dr.Item("TriggerError")
                If strTriggerError Is Nothing Then strTriggerError = ""
                ' The trigger error header is only added when there is error text.
                If strTriggerError.Length > 0 Then EML.AddHeaderField("Email2DB-TriggerError", strTriggerError)
                ' Removes the mailer headers from the message before it is returned as MIME.
                EML.RemoveHeaderField("X-Mailer")
                EML.RemoveHeaderField("X-MimeOLE")
                Return EML.GetMime

            End If

        Catch

            Return "Error:" & Err.Description

        End Try

    End Function

    ''' <summary>
    ''' EML is passed ByRef and is replaced with the blob's MIME on success. It returns an empty
    ''' string for success or text beginning with "Error:".
    ''' </summary>
    Public Function GetMessageBlob(ByRef EML As Email, ByVal Name As String, ByVal URL As String) As String


        Try

            If Len(Name) > 0 Then

                Dim BLOB As nsoftware.InAzure.Blob
                Dim strContainer As String = ""
                Dim intPos As Integer

                intPos = InStr(9, URL, "/")
                If intPos > 0 Then
                    strContainer = Mid(URL, intPos + 1)
                    intPos = InStr(1, strContainer, "/")
                    If intPos > 0 Then
                        strContainer = Mid(strContainer, 1, intPos - 1)
                    End If
                End If

                ' A new client is configured on every call with the registry account and key and
                ' the container parsed from the URL.
                BLOB = New nsoftware.InAzure.Blob
                BLOB.Reset()
                BLOB.Timeout = 120
                BLOB.Account = MessageStoreAzureAccount
                BLOB.AccessKey = MessageStoreAzureKey
                BLOB.ContainerName = strContainer
                BLOB.GetBlob(Name)
                ' The blob text is parsed as MIME. The blob-name header is then re-added so the
                ' rebuilt message still names its source.
                If Len(BLOB.BlobData) > 0 Then
                    EML.SetFromMimeText(BLOB.BlobData)
                    EML.AddHeaderField("Email2DBBlobName", Name)
                    Return ""
                Else
                    Return "Error:No Blob Data"
                End If

            Else

                Return "Error:No Blob Name"

            End If

        Catch

            Return "Error:" & Err.Description & " GetMessageBlob"

        End Try

    End Function

    ''' <summary>
    ''' Each matched row becomes one comma-separated line. The legacy log files are only read when
    ''' the message store returns no rows, which includes a failed query.
    ''' </summary>
    Public Function GetMessageLogs(ByVal RecordNo As Long, ByVal UID As String) As String

        ' get event log entries
        ' supports old and new multi-line log format
        ' log file is no longer stored as a separate file, all logging is recorded with each system process object and then retrieved from the message store when needed

        Try

            Dim blnFound As Boolean = False
            Dim sb As New System.Text.StringBuilder
            ' For example, RecordNo 42 with UID "abc" gives "...WHERE RecordNoMessage=42 OR
            ' UIDMessage='abc' ORDER BY RecordNo". An empty UID leaves out the OR clause.
            Dim dt As DataTable = GetMessageStoreDataTable("SELECT * FROM MessageLog WHERE RecordNoMessage=" & RecordNo.ToString & IIf(UID.Length > 0, " OR UIDMessage=" & FormatSQLFieldValue(UID), "") & " ORDER BY RecordNo")
            If Not dt Is Nothing Then
                Dim dr As DataRow
                For Each dr In dt.Rows
                    sb.Append(GetLogLine(dr))
                    blnFound = True
                Next
            End If

            ' No rows means GetMessageLogsOldStyle is queried instead.
            If blnFound Then

                Return sb.ToString

            Else

                Return GetMessageLogsOldStyle(RecordNo, UID)

            End If

        Catch

            Return Err.Description

        End Try

    End Function

    ''' <summary>
    ''' Reads the edge log file first and then the message server log, each only if it exists under
    ''' DDFPath. Rows are matched by UID only; RecordNoMessage is just written into each output
    ''' line.
    ''' </summary>
    Private Function GetMessageLogsOldStyle(ByVal RecordNoMessage As Long, ByVal UID As String) As String

        Try

            Dim ts As DataTable
            Dim dr As DataRow
            Dim sb As New System.Text.StringBuilder
            Dim oConn As System.Data.SQLite.SQLiteConnection
            Dim da As System.Data.SQLite.SQLiteDataAdapter

            If My.Computer.FileSystem.FileExists(DDFPath & "Email2DBEdgeServerLog.db3") Then

                ts = New DataTable
                ' The path's backslashes are doubled for the SQLite Data Source, as in
                ' InitSettings.
                oConn = New System.Data.SQLite.SQLiteConnection("Data Source=" & Replace(DDFPath, "\", "\\") & "Email2DBEdgeServerLog.db3")
                da = New Data.SQLite.SQLiteDataAdapter("SELECT * FROM EventLog WHERE UID=" & FormatSQLFieldValue(UID), oConn)
                da.Fill(ts)
                oConn.Close()

                For Each dr In ts.Rows
                    sb.Append(GetLogLineOldStyle(dr, RecordNoMessage))
                Next

            End If

            If My.Computer.FileSystem.FileExists(DDFPath & "Email2DBMessageServerLog.db3") Then

                ts = New DataTable
                oConn = New System.Data.SQLite.SQLiteConnection("Data Source=" & Replace(DDFPath, "\", "\\") & "Email2DBMessageServerLog.db3")
                da = New Data.SQLite.SQLiteDataAdapter("SELECT * FROM EventLog WHERE UID=" & FormatSQLFieldValue(UID), oConn)
                da.Fill(ts)
                oConn.Close()

                For Each dr In ts.Rows
                    sb.Append(GetLogLineOldStyle(dr, RecordNoMessage))
                Next

            End If

            Return sb.ToString

        Catch

            Return Err.Description

        End Try

    End Function

    ''' <summary>
    ''' Produces ten comma-separated fields ending in a line feed. Under Resume Next, a failure in
    ''' the expression returns Nothing, which appends nothing to the caller's builder.
    ''' </summary>
    Public Function GetLogLine(ByVal Row As DataRow) As String

        ' format log XML for single line log entry
        ' Note: log XML data should not contain a new line

        On Error Resume Next

        Return Row("RecordNo").ToString & "," & Row("RecordNoMessage") & "," & Row("AccountID") & "," & Row("TriggerID") & "," & Row("Source") & "," & Row("NodeType") & "," & Row("NodeName") & "," & Format(Row("DateStamp"), "yyyy-MM-dd HH:mm:ss") & "," & Row("Error") & "," & Row("Line") & vbLf

    End Function

    ''' <summary>
    ''' Produces the same ten-field layout as GetLogLine. The three fields the old schema lacks
    ''' (Source, NodeType and NodeName) are left empty.
    ''' </summary>
    Private Function GetLogLineOldStyle(ByVal Row As DataRow, ByVal RecordNoMessage As Long) As String

        ' old style single line log entry

        Try

            Dim blnError As Boolean
            Dim strDetail As String

            strDetail = Row("Detail")
            ' A leading "*" in Detail marks an error entry. It is removed, and the flag is written
            ' as True or False in the ninth field.
            If Mid(strDetail, 1, 1) = "*" Then
                blnError = True
                strDetail = Mid(strDetail, 2)
            Else
                blnError = False
            End If

            Return Row("ID").ToString & "," & RecordNoMessage & "," & Row("AccountID") & "," & Row("TriggerID") & ",,,," & Format(Row("DateStamp"), "yyyy-MM-dd HH:mm:ss") & "," & blnError & "," & strDetail & vbLf

        Catch

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Recomputes the base64 MD5 of the message's UID without its brackets and compares it with the
    ''' supplied hash. It returns False for a missing record or any error.
    ''' </summary>
    Public Function CheckMessageUIDHash(ByVal RecordNo As Long, ByVal Hash As String) As Boolean

        Try

            Dim SQL As String = "SELECT UID FROM MessageStore WHERE RecordNo=" & RecordNo.ToString
            Dim dt As New DataTable
            Dim dr As DataRow

            dr = GetMessageStoreDataRow(SQL)
            If Not dr Is Nothing Then
                Dim strUID As String = dr("UID")
                strUID = StripBrackets(strUID)
                ' Spaces are turned back into "+" because a "+" in a base64 value becomes a space
                ' when read from a URL query string.
                If Base64Compare(MD5Hash(strUID, "Base64"), Replace(Hash, " ", "+")) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Return a decoded string value for the passed string
    ''' </summary>
    ''' <param name="CString">The encoded string</param>
    ''' <returns>The decoded string</returns>
    ''' <remarks></remarks>
    Private Function DecodedConnectionString(ByVal CString As String) As String

        ' Any error returns the input unchanged. Only the first "{enc:...}" segment is replaced.
        On Error GoTo LocalExit

        Dim intPos As Integer
        Dim intPosEnd As Integer
        Dim strEnc As String

        intPos = InStr(1, CString, "{enc:")
        If intPos > 0 Then
            intPosEnd = InStr(intPos, CString, "}")
            If intPosEnd > 0 Then
                ' "{enc:" is 5 characters, so the payload starts at intPos + 5. With the segment
                ' at 10 and "}" at 18, that is Mid(CString, 15, 3).
                strEnc = Mid(CString, intPos + 5, intPosEnd - (intPos + 5))
                CString = Replace(CString, "{enc:" & strEnc & "}", EncStr(strEnc, "connectstringenc"))
            End If
        End If

LocalExit:
        Return CString

    End Function

    ''' <summary>
    ''' XORs each character with the key character at the same position, cycling through the key.
    ''' Because XOR undoes itself, the same call both encodes and decodes.
    ''' </summary>
    Private Function EncStr(ByVal strS As String, ByVal strP As String) As String

        On Error Resume Next

        Dim c As Integer
        Dim pl As Long
        Dim sl As Long
        Dim i As Long
        pl = Len(strP)
        sl = Len(strS)
        For i = 1 To sl
            ' Cycles the key index through 1 to pl. A True comparison counts as -1, so when i Mod
            ' pl is 0 the index becomes pl. With a key of length 4, i = 4 gives 0 - (4 * -1) = 4.
            c = Asc(Mid(strP, (i Mod pl) - (pl * (i Mod pl = 0)), 1))
            Mid(strS, i, 1) = Chr(Asc(Mid(strS, i, 1)) Xor c)
        Next
        Return strS

    End Function


    ''' <summary>
    ''' Return path safe string
    ''' 
    ''' </summary>
    ''' <param name="FileName">Path string</param>
    ''' <returns>Path safe string</returns>
    ''' <remarks></remarks>
    Public Function PrepareFileName(ByVal FileName As String, Optional ByVal ReplaceWith As String = "") As String

        ' Reserved path characters become spaces, then ".." and double spaces are each reduced in
        ' one pass. For example, "a:b/c." becomes "a b c." and then "a b c" once the trailing dot
        ' is removed.
        On Error Resume Next

        Dim ret As String

        ret = Replace(FileName, "<", " ")
        ret = Replace(ret, ">", " ")
        ret = Replace(ret, ":", " ")
        ret = Replace(ret, "/", " ")
        ret = Replace(ret, "\", " ")
        ret = Replace(ret, "|", " ")
        ret = Replace(ret, "?", " ")
        ret = Replace(ret, "*", " ")
        ret = Replace(ret, "..", ".")
        ret = Replace(ret, "  ", " ")
        ret = Trim(ret)

        ' Only whether ReplaceWith is non-empty matters here. Spaces always become underscores, so
        ' "a b c" turns into "a_b_c".
        If Len(ReplaceWith) > 0 Then
            ret = Replace(ret, " ", "_")
        End If

        If Right(ret, 1) = "." Then
            ret = Mid(ret, 1, Len(ret) - 1)
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Remove brackets from around a string
    ''' 
    ''' </summary>
    ''' <param name="Data">String</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function StripBrackets(ByVal Data As String) As String

        Dim strL As String
        Dim strR As String

        On Error GoTo LocalError

        ' The first and last characters are each removed independently when they are any bracket,
        ' so "(x]" becomes "x". Strings of length 2 or less, such as "<>", are returned unchanged.
        If Len(Data) > 2 Then

            strL = Mid(Data, 1, 1)
            strR = Mid(Data, Len(Data), 1)

            Select Case strL

                Case "<", "[", "(", "{"
                    Data = Mid(Data, 2)

            End Select

            Select Case strR

                Case ">", "]", ")", "}"
                    Data = Mid(Data, 1, Len(Data) - 1)

            End Select

        End If

LocalExit:
        Return Data

LocalError:
        Return Data

    End Function

    ''' <summary>
    ''' Return true if request is mobile device
    ''' </summary>
    ''' <param name="Req"></param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Function IsMobile(ByVal Req As HttpRequest) As Boolean

        ' Trusts the browser capabilities first. Only when they say not mobile does it scan the
        ' user agent.
        Try

            If Req.Browser.IsMobileDevice Then

                Return True

            Else

                Dim i As Integer, serList As String() = {
            "midp", "j2me", "avant", "docomo", "novarra", "palmos", "palmsource",
            "240x320", "opwv", "chtml", "pda", "windows ce", "mmp/",
            "blackberry", "mib/", "symbian", "wireless", "nokia", "hand", "mobi",
            "phone", "cdm", "up.b", "audio", "SIE-", "SEC-", "samsung", "HTC", "mot-",
            "mitsu", "sagem", "sony", "alcatel", "lg", "eric", "vx", "NEC", "philips",
            "mmm", "xx", "panasonic", "sharp", "wap", "sch", "rover", "pocket", "benq",
            "java", "pt", "pg", "vox", "amoi", "bird", "compal", "kg", "voda",
            "sany", "kdd", "dbt", "sendo", "sgh", "gradi", "jb", "dddi", "moto", "iphone"}

                ' Both the agent and each list entry are lowercased, so "SIE-" matches "sie-".
                ' Each entry is a plain substring match anywhere in the agent. A missing UserAgent
                ' raises an error that results in False.
                Dim uaStr As String = Req.UserAgent.ToLower()

                For i = 0 To serList.GetUpperBound(0)
                    If uaStr.IndexOf(serList(i).ToLower()) >= 0 Then
                        Return True
                    End If
                Next i

            End If

        Catch

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Wraps the value in single quotes after doubling any embedded quote. For example, O'Brien
    ''' becomes 'O''Brien'. Line breaks and tabs become spaces, and vbCrLf is handled before vbCr
    ''' and vbLf so a CRLF pair yields one space, not two.
    ''' </summary>
    Public Function FormatSQLFieldValue(ByVal strData As String) As String

        On Error Resume Next

        strData = Replace(strData, "'", "''")
        strData = Replace(strData, vbCrLf, " ")
        strData = Replace(strData, vbCr, " ")
        strData = Replace(strData, vbLf, " ")
        strData = Replace(strData, vbTab, " ")
        strData = "'" & strData & "'"

        Return strData

    End Function


End Module
