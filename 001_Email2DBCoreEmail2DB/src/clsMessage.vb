' Holds one email message as it moves through processing: its addresses, body, dates, headers,
' attachments, the fields extracted for a trigger, SQL settings and a per-message log. Headers are
' kept twice, as parsed 1-based name/value arrays and as raw header text. Assigning MessageHeader
' parses the text into the arrays, and AddHeader, SetHeaderValue and RemoveHeader rebuild the text
' from the arrays through RefreshStrHeader, which keeps the two in step. Assigning Trigger copies
' that trigger's field definitions and database settings onto the message. The sender IP, the word
' indexes and the link GUID are worked out on first read and cached in private fields.
Imports Microsoft.VisualBasic
Imports System.Resources
Imports System.Text.Encoding
Imports System.Data.OleDb
Imports Chilkat
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Most state is public fields that callers set directly; New creates the attachment and field
''' collections and the header arrays, so they are ready before any header or attachment is added.
''' </summary>
Public Class clsMessage
    Public Account As clsAccount
    Public EdgeQueueRecordNo As Integer
    Public ValidateActionID As String
    Public ValidationRequired As Boolean
    Public ValidationInputFieldsXML As String
    Public Source As String
    Public MessageText As String
    Public ContentType As String
    Public CharSet As String
    Public Body As String
    Public HTML As String
    Public Dated As Date
    Public OrigDate As Date
    Public From As String
    Public FromName As String
    Public Sender As String
    Public ReplyTo As String
    Public InReplyTo As String
    Public References As String
    Public ReturnPath As String
    Public ToAddress As String
    Public ToAddressWithName As String
    Public CC As String
    Public CCWithName As String
    Public BCC As String
    Public BCCWithName As String
    Public Subject As String
    Public Comments As String
    Public Size As Integer
    Public NewMessage As Boolean
    Public ReadReceipt As Boolean
    Public IsRead As Boolean
    Public Importance As String
    Public Sensitivity As String
    Public ExtractPoint As Integer
    Public ExtractPointSubject As Integer
    Public SQLBuiltIN As Boolean
    ''' <summary>
    ''' Taken from the trigger's database settings when Trigger is assigned, or set to 3 when the
    ''' trigger uses the internal database; it is passed to every SQL builder call.
    ''' </summary>
    Public SQLDialect As Short
    Public SQLStatement As String
    Public SQLUpdate As String
    Public SQLSelect As String
    Public SQLConnection As String
    Public SQLSuccess As Boolean
    Public SQLError As String
    Public SQLCustom As Boolean
    Public SQLTimeout As Short
    Public SQLKeyFieldBlank As Boolean
    Public TriggerConditionPassed As Boolean
    Public TriggerAddToLocalStore As Boolean
    Public TriggerInSchedule As Boolean
    Public Executed As Boolean
    Public FolderID As String
    Public UserID As String
    Public Outbox As Boolean        'used in send new
    Public Reprocess As Boolean
    Public TestMessage As Boolean
    ''' <summary>
    ''' Count of used header slots. Headers and Values are read from index 1 to NoHeaders, and index
    ''' 0 is left unused.
    ''' </summary>
    Public NoHeaders As Short
    Public Attachments As colMSGAttachments
    Public RelatedItems As colMSGAttachments
    Public ExtractedFields As colMSGFields
    ''' <summary>
    ''' Semicolon-separated list of file paths removed by DeleteTempAttachments; each path must be
    ''' followed by a ";", because the piece after the last separator is not processed.
    ''' </summary>
    Public TempFiles As String
    Public Keywords As String
    Public LastErrorNumber As Integer
    Public LastError As String
    Public ErrorCount As Short
    Public ExecutingSnippet As String
    Public MessageStoreRecordNumber As Integer
    Private Headers() As String
    Private Values() As String
    ''' <summary>
    ''' Loop index of HeaderNumber, shared at class level; after a match it is left on the matching
    ''' slot, and HeaderValue reads Values(H) relying on that.
    ''' </summary>
    Private H As Short
    ''' <summary>
    ''' Raw header text rebuilt from the arrays; HeaderCRLF keeps it ending in a blank line (CRLF
    ''' CRLF).
    ''' </summary>
    Private strHeaders As New System.Text.StringBuilder
    Private myTrigger As clsAccountTrigger
    Private strLog As New Text.StringBuilder
    Private strMessageID As String
    Private strMessageHash As String
    ''' <summary>
    ''' Set by the first HashMessage call only, and used by HashChanged as the baseline.
    ''' </summary>
    Private strMessageHashOriginal As String
    Private strGUID As String
    Private strWordIndex As String
    Private strWordIndexSorted As String
    Private strWordIndexWithCount As String
    Private strWordIndexWithCountSorted As String
    ''' <summary>
    ''' Cache for GetKeyword, filled once from WordIndexWithCountSorted; strKeywordsArrayInited
    ''' marks that it has been filled.
    ''' </summary>
    Private strKeywordsArray() As String
    Private strKeywordsArrayInited As Boolean
    Private strFromIP As String
    Private strGeoCity As String
    Private strGeoCountry As String
    Private strGeoOrganization As String
    Private blnGeoIPRead As Boolean

    ''' <summary>
    ''' Resolves the organization in order: the account's organization, else a folder lookup when
    ''' UserID is "-", else a user lookup. An empty result falls back to the first entry in
    ''' Organizations.
    ''' </summary>
    Public ReadOnly Property OrganizationID() As String
        Get
            On Error Resume Next
            Dim strOrgID As String
            If Account IsNot Nothing Then
                strOrgID = Account.OrganizationID
            Else
                If UserID = "-" Then
                    strOrgID = Folders.OrganizationIDForFolderID(FolderID)
                Else
                    strOrgID = Users.OrganizationIDForUserID(UserID)
                End If
            End If
            If strOrgID.Length = 0 Then strOrgID = Organizations(1).ID
            Return strOrgID
        End Get
    End Property

    Public Property Trigger() As clsAccountTrigger
        Get
            On Error Resume Next
            Trigger = myTrigger
        End Get
        Set(ByVal Value As clsAccountTrigger)
            ' Setting Nothing stores it and leaves ExtractedFields and the SQL fields as they
            ' were.
            On Error GoTo PROC_ERR

            myTrigger = Value
            If myTrigger Is Nothing Then Exit Property
            ' ExtractedFields is replaced with a new collection, one field per entry of the
            ' trigger's FieldsToProcess (read 1-based), so fields from any earlier trigger are
            ' dropped.
            ExtractedFields = New colMSGFields
            Dim i As Integer
            Dim NewField As clsMessageField
            For i = 1 To myTrigger.FieldsToProcess.Count
                NewField = New clsMessageField
                With myTrigger.FieldsToProcess.Item(i)
                    NewField.Name = .Name
                    NewField.InsertInto = .InsertInto
                    NewField.InsertField = .InsertFieldName
                    ' EnvVar is copied only when the trigger field has an environment variable
                    ' set; otherwise it keeps the clsMessageField default.
                    If .EnvironmentVarSet Then NewField.EnvVar = .EnvironmentVarName
                    NewField.OutlookContactField = .MapToOutLookContact
                    NewField.KeyField = .KeyExists
                    NewField.FieldType = .FieldType
                    NewField.FieldLength = .MaxLength
                End With
                ExtractedFields.Add(NewField)
            Next
            ' An external database uses the trigger's own connection string and dialect. The
            ' internal one gets an empty connection string, dialect 3 and SQLBuiltIN set, and the
            ' three statements below are then built for that dialect.
            If myTrigger.DatabaseUpdateEnabled Then
                If myTrigger.DatabaseUpdate.UseInternal = False Then
                    SQLConnection = myTrigger.DatabaseUpdate.ConnectionString
                    SQLDialect = myTrigger.DatabaseUpdate.Dialect
                    SQLBuiltIN = False
                Else
                    SQLConnection = ""
                    SQLDialect = 3
                    SQLBuiltIN = True
                End If
                SQLStatement = myTrigger.SQLStatement(SQLDialect, True)
                SQLUpdate = myTrigger.SQLUpdateStatement(SQLDialect)
                SQLSelect = myTrigger.SQLSelectStatement(SQLDialect, False)
                SQLCustom = False
                ' When both the update and the main statement come out empty, database updating is
                ' switched off on the trigger object itself, not just on this message, so the
                ' change is seen by every user of that trigger.
                If ((Len(SQLUpdate) = 0) And (Len(SQLStatement) = 0)) Then
                    myTrigger.DatabaseUpdate.Enabled = False
                End If
            End If
            Exit Property
PROC_ERR:
            SystemError("clsMessage.LetTrigger", "")
            ' After logging, execution resumes at the statement after the one that failed, so a
            ' failure while copying one field does not stop the rest of the setter.
            Resume Next
        End Set
    End Property

    Public ReadOnly Property FromFull() As String
        Get
            On Error Resume Next
            If Len(FromName) > 0 Then
                FromFull = FromName & " <" & From & ">"
            Else
                FromFull = From
            End If
        End Get
    End Property

    Public Property FromIP() As String
        Get
            If Len(strFromIP) = 0 Then
                strFromIP = HeaderValue("Email2DB-SenderIP")
                If Len(strFromIP) = 0 Then
                    strFromIP = HeaderValue("X-Originating-IP")
                    If Len(strFromIP) > 0 Then
                        If Mid(strFromIP, 1, 1) = "[" Then strFromIP = Mid(strFromIP, 2)
                        strFromIP = TrimEndCharIf(strFromIP, "]")
                    End If
                    ' HeaderValue returns a single value per header name. During LoadHeaders a
                    ' repeated Received header replaces the earlier one, so only the last Received
                    ' line and its continuation lines are searched here.
                    If Len(strFromIP) = 0 Then strFromIP = ExtractIPAddress(HeaderValue("Received"), True)
                End If
            End If
            Return strFromIP
        End Get
        Set(ByVal Value As String)
            strFromIP = Value
        End Set
    End Property

    Public Property MessageHeader() As String
        Get
            MessageHeader = strHeaders.ToString
        End Get
        Set(ByVal vData As String)
            strHeaders = New Text.StringBuilder(vData)
            HeaderCRLF()
            LoadHeaders()
        End Set
    End Property

    Public Property MessageID() As String
        Get
            MessageID = strMessageID
        End Get
        Set(ByVal vData As String)
            ' Stored with its angle brackets stripped, so a value read back may differ from the
            ' one assigned.
            strMessageID = StripBrackets(vData)
        End Set
    End Property

    Public ReadOnly Property TempPath() As String
        Get
            On Error GoTo Proc_Err
            ' Any error while looking up the organization's temp path also falls back to the Temp
            ' folder under DDFPath.
            If Account Is Nothing Then
                TempPath = DDFPath & "Temp\"
            Else
                TempPath = Organizations(Account.OrganizationID).TempPath
            End If
            Exit Property
Proc_Err:
            TempPath = DDFPath & "Temp\"

        End Get
    End Property

    Public ReadOnly Property LinkGUID() As String
        Get
            On Error Resume Next
            ' Created on first read when empty. New sets it to the message's initial MessageID, so
            ' by default it matches that GUID.
            If Len(strGUID) = 0 Then strGUID = GetGUID()
            Return strGUID
        End Get

    End Property

    Public ReadOnly Property Digest(Optional ByVal DigestLength As Short = 0) As String
        Get
            Dim strDigest As String

            On Error Resume Next
            ' A length of 0 means 250. When the body is longer than the length plus 50 (300
            ' characters by default), only that slice is cleaned, and the result always ends in
            ' "..." even if cleaning shortened it. Example: a 1000-character body gives 300
            ' characters, which are trimmed and stripped of white space, then cut to 247
            ' characters plus "...", for 250 in all.
            If DigestLength = 0 Then DigestLength = 250
            Dim blnPadded As Boolean
            If Len(Body) > DigestLength + 50 Then
                strDigest = Mid$(Body, 1, DigestLength + 50)
                blnPadded = True
            Else
                'it is not that long so copy the whole body
                strDigest = Body
            End If
            strDigest = TrimBlanks(strDigest)
            strDigest = RemoveWhiteSpace(strDigest)
            ' A short body gets "..." only if it is still over the limit after cleaning. A
            ' 280-character body that cleans down to 240 characters is returned whole, with no
            ' ellipsis.
            If Not blnPadded Then
                If Len(strDigest) > DigestLength Then
                    strDigest = Mid$(strDigest, 1, DigestLength - 3) & "..."
                End If
            Else
                If Len(strDigest) > DigestLength Then
                    strDigest = Mid$(strDigest, 1, DigestLength - 3)
                End If
                strDigest = strDigest + "..."
            End If
            Digest = strDigest

        End Get
    End Property

    Public ReadOnly Property ErrorLog() As String
        Get
            On Error Resume Next
            ' ErrorLog and Log return the same buffer, which holds every line AddToLog wrote,
            ' errors and other entries alike.
            ErrorLog = strLog.ToString
        End Get
    End Property

    Public ReadOnly Property Log() As String
        Get
            On Error Resume Next

            Log = strLog.ToString
        End Get
    End Property

    Public ReadOnly Property WordIndex() As String
        Get
            ' Each of the four index properties caches its own variant. Top takes effect only on
            ' the first read of a sorted variant; later reads return the cached text whatever Top
            ' is passed.
            If Len(strWordIndex) = 0 Then strWordIndex = CreateMessageIndex(False, False)
            WordIndex = strWordIndex
        End Get
    End Property

    Public ReadOnly Property WordIndexSorted(Optional ByVal Top As Short = 0) As String
        Get
            If Len(strWordIndexSorted) = 0 Then strWordIndexSorted = CreateMessageIndex(False, True, Top)
            WordIndexSorted = strWordIndexSorted
        End Get
    End Property

    Public ReadOnly Property WordIndexWithCount() As String
        Get
            If Len(strWordIndexWithCount) = 0 Then strWordIndexWithCount = CreateMessageIndex(True, False)
            WordIndexWithCount = strWordIndexWithCount
        End Get
    End Property

    Public ReadOnly Property WordIndexWithCountSorted(Optional ByVal Top As Short = 0) As String
        Get
            If Len(strWordIndexWithCountSorted) = 0 Then strWordIndexWithCountSorted = CreateMessageIndex(True, True, Top)
            WordIndexWithCountSorted = strWordIndexWithCountSorted
        End Get
    End Property

    Public ReadOnly Property ValidateURL() As String
        Get
            ' The id parameter is the queue record number, a hyphen, and the MD5 hash of
            ' MessageID, URL-encoded together.
            ValidateURL = GlobalSettings.ValidationURL & "?id=" & _
                                    URLEncode(EdgeQueueRecordNo & "-" & MD5Hash(MessageID, ""))
        End Get
    End Property

    Public ReadOnly Property ViewURL() As String
        Get
            ' The organization ID and LinkGUID are joined with no separator inside the id
            ' parameter.
            ViewURL = GlobalSettings.WebServicesURL & "viewmessage.aspx?" & _
              "id=" & OrganizationID & LinkGUID
        End Get
    End Property

    Public Sub AddHeader(ByVal Header As String, ByVal Value As String, Optional ByRef DontRefresh As Boolean = False)
        'adds a new header to the end of the MIME part of the message
        On Error Resume Next
        Header = Trim(Header)
        Dim iHeader As Short
        ' Header names match without regard to case. An existing header has the new value added to
        ' its end after a space instead of being replaced, which is how AddHeader differs from
        ' SetHeaderValue.
        iHeader = HeaderNumber(Header)
        If iHeader = 0 Then
            NoHeaders = NoHeaders + 1
            ReDim Preserve Headers(NoHeaders)
            ReDim Preserve Values(NoHeaders)
            Headers(NoHeaders) = Header
            Values(NoHeaders) = Value
        Else
            Values(iHeader) = Values(iHeader) & " " & Trim(Value)
        End If
        'append the new header to the Mime version

        If DontRefresh = False Then RefreshStrHeader()
    End Sub

    Public Sub RemoveHeader(ByVal Header As String)
        'removes a header from the MIME Part of the message
        On Error Resume Next
        Dim i As Short
        Header = Trim(Header)
        Dim iHeader As Short
        iHeader = HeaderNumber(Header)
        If iHeader > 0 Then
            ' The later slots shift down one place over the removed slot, and the arrays then
            ' shrink by one. With one header the count simply drops to 0.
            If NoHeaders > 1 Then
                Dim iStart As Short = iHeader
                For i = iStart To NoHeaders - 1
                    Headers(i) = Headers(i + 1)
                    Values(i) = Values(i + 1)
                Next
            End If
            NoHeaders = NoHeaders - 1
            ReDim Preserve Headers(NoHeaders)
            ReDim Preserve Values(NoHeaders)
            RefreshStrHeader()
        End If
    End Sub

    Public Sub RefreshStrHeader()
        On Error Resume Next
        Dim i As Integer
        ' The text is rebuilt as "Name: Value" lines in slot order, so any original folding,
        ' spacing and ordering of the raw header is lost after the first change.
        strHeaders = New Text.StringBuilder
        For i = 1 To NoHeaders
            strHeaders.Append(Headers(i) & ": " & Values(i) & vbCrLf)
        Next
        HeaderCRLF()
    End Sub

    Public Function HeaderName(ByVal Index As Short) As String
        'retrieves the header name for the header found at position Index
        On Error Resume Next
        ' Returns Nothing for an index outside 1 to NoHeaders.
        If (Index > 0 And Index <= NoHeaders) Then
            HeaderName = Headers(Index)
        End If
    End Function

    Public Function HeaderValue(ByVal Index) As String
        'retrieves the header value for the header found at position Index
        On Error Resume Next
        Dim iHeader As Short
        ' A numeric argument, including a numeric string such as "3", is treated as a slot number;
        ' any other value is looked up as a header name. Nothing is returned when neither finds a
        ' header.
        If IsNumeric(Index) Then
            If (Index > 0 And Index <= NoHeaders) Then HeaderValue = Values(Index)
        Else
            iHeader = HeaderNumber(CStr(Index))
            ' Reads Values(H) rather than Values(iHeader); HeaderNumber leaves H on the matching
            ' slot, so both give the same value.
            If iHeader > 0 Then HeaderValue = Values(H)
        End If

    End Function

    Public Function HeaderNumber(ByVal Name As String) As Short
        On Error Resume Next
        Name = LCase(Name)
        'lookup the Name of the header
        For H = 1 To NoHeaders
            If LCase(Headers(H)) = Name Then
                HeaderNumber = H
                Exit Function
            End If
        Next
        HeaderNumber = 0
    End Function

    Public Sub HeaderCRLF()
        'check to see if we have crlf at the end of the header string
        On Error Resume Next
        Dim HeaderStr As String = strHeaders.ToString
        ' Example: "A: b" gets two CRLFs appended, "A: b" followed by one CRLF gets one more, and
        ' text already ending in CRLF CRLF is left unchanged.
        If Right(HeaderStr, 4) <> vbCrLf & vbCrLf Then
            If Right(HeaderStr, 2) = vbCrLf Then
                strHeaders.Append(vbCrLf)
            Else
                strHeaders.Append(vbCrLf & vbCrLf)
            End If
        End If
    End Sub

    Public Sub RemoveHeaderFromMime()
        'removes header from the messasge - used to save only the Mime part
        'to another folder with its HEADERS
        On Error Resume Next
        Dim i As Integer
        ' Finds the first blank line. Adding 4 skips both CRLF pairs, so MessageText keeps only
        ' what follows the header block. Text without a blank line is left unchanged.
        i = InStr(1, MessageText, vbCrLf & vbCrLf)
        If i > 0 Then
            i = i + 4
            MessageText = Mid$(MessageText, i)
        End If
    End Sub


    Public Sub SetHeaderValue(ByVal Header As String, ByRef Value As String)
        'sets the value of the header Header to Value
        On Error GoTo L_Err
        Dim iHeader As Short
        ' Unlike AddHeader, the name is not trimmed here, and an existing value is replaced by the
        ' trimmed new value. A missing header is added at the end. Any error leaves the sub
        ' without logging.
        iHeader = HeaderNumber(Header)
        If iHeader = 0 Then
            NoHeaders = NoHeaders + 1
            iHeader = NoHeaders
            ReDim Preserve Headers(NoHeaders)
            ReDim Preserve Values(NoHeaders)
            Headers(iHeader) = Header
        End If
        Values(iHeader) = Trim(Value)
        RefreshStrHeader()
L_Err:
    End Sub

    Public Sub RemoveBracketsFromAddress()
        On Error Resume Next
        From = StripBrackets(From)
        ToAddress = StripBrackets(ToAddress)
    End Sub

    Public Sub DeleteTempAttachments()
        On Error Resume Next
        Dim i As Short
        ' Files are deleted only for attachments and related items that have a stored location,
        ' then for each entry in TempFiles. The file deletions are asked to report no errors.
        For i = 1 To Attachments.Count
            If Len(Attachments.Item(i).Location) > 0 Then
                KillFile(Attachments.Item(i).Location, False)
            End If
        Next
        For i = 1 To RelatedItems.Count
            If Len(RelatedItems.Item(i).Location) > 0 Then
                KillFile(RelatedItems.Item(i).Location, False)
            End If
        Next
        Dim strFiles() As String
        If Len(TempFiles) > 0 Then
            strFiles = Split(TempFiles, ";")
            ' The loop stops one short of the last split element, which is the empty piece after a
            ' trailing ";".
            For i = 0 To UBound(strFiles) - 1
                If Len(strFiles(i)) > 0 Then KillFile(strFiles(i), False)
            Next
        End If

    End Sub

    Public Function HashMessage() As String
        On Error Resume Next
        ' The hash covers the current header text followed by MessageText. The first call also
        ' records it as the original hash that HashChanged compares against.
        strMessageHash = MD5Hash(strHeaders.ToString & MessageText, "")
        If Len(strMessageHashOriginal) = 0 Then strMessageHashOriginal = strMessageHash
        Return strMessageHash
    End Function

    Public Function HashChanged() As Boolean
        On Error Resume Next
        ' Reports a change when HashMessage has never been called. Otherwise it rehashes the
        ' headers and text and compares the result with the original using Base64Compare,
        ' returning False when they match.
        If Len(strMessageHashOriginal) > 0 Then
            If Not Base64Compare(MD5Hash(strHeaders.ToString & MessageText, ""), strMessageHashOriginal) Then
                Return True
            End If
        Else
            Return True
        End If
    End Function

    Public Sub AddToLog(ByRef MSG As String, Optional ByRef DetailLevel As Short = 0)
        On Error Resume Next
        Dim LogIt As Boolean
        ' MSG is passed by reference, so the caller's string also gets the snippet suffix and is
        ' cut to 500 characters.
        If Len(ExecutingSnippet) > 0 Then MSG = MSG & " (Snippet " & ExecutingSnippet & ")"
        If Len(MSG) > 500 Then MSG = Mid(MSG, 1, 500)
        ' A message starting with "*" counts as an error. It is always logged, becomes LastError
        ' and raises the error counts on the message, on its account and, when the account is set,
        ' on the trigger.
        If Mid(MSG, 1, 1) = "*" Then
            LogIt = True
            LastError = MSG
            ErrorCount = ErrorCount + 1
            If Not Account Is Nothing Then
                Account.Errors = Account.Errors + 1
                If Not Trigger Is Nothing Then
                    Trigger.ErrorCount = Trigger.ErrorCount + 1
                End If
            End If
        End If
        Debug.Print(MSG)
        ' Besides errors, a line is logged for a test message, for a DetailLevel from 1 up to the
        ' global LogLevel, and for DetailLevel 0 once LogLevel is above 1. With LogLevel 2, a
        ' DetailLevel 3 message is dropped unless it is an error or a test message.
        If TestMessage Then LogIt = True
        If (DetailLevel > 0 And DetailLevel <= GlobalSettings.LogLevel) Then LogIt = True
        If (DetailLevel = 0 And GlobalSettings.LogLevel > 1) Then LogIt = True
        If LogIt Then strLog.AppendLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & "," & MSG)
    End Sub

    Private Function MSGXML(ByRef Data As String) As String
        On Error Resume Next
        ' Data is passed by reference, so the caller's variable is replaced by the escaped text.
        ' Angle brackets become entities, tab, CR, LF and Chr(26) become "#x..;"-style codes, and
        ' the result is then passed through UEncode. An empty string returns "".
        If Data.Length Then
            Data = Replace(Data, "<", "&lt;")
            Data = Replace(Data, ">", "&gt;")
            Data = Replace(Data, vbTab, "#x9;")
            Data = Replace(Data, vbCr, "#xD;")
            Data = Replace(Data, vbLf, "#xA;")
            Data = Replace(Data, Chr(26), "#1A;")
            Data = UEncode(Data)
            MSGXML = Data
        Else
            MSGXML = ""
        End If
    End Function
    Private Sub LoadHeaders()
        'iterates through the HeaderStr loading the Field names and values into the header array
        'then the custome values array
        Dim iFirstSem As Short
        Dim i As Integer
        Dim strName As String = ""
        On Error GoTo L_Err
        Dim strRows() As String
        Dim iHeader As Short
        Dim strValue As String
        ' The rows are split from the text before the loop. SetHeaderValue and RefreshStrHeader
        ' rebuild strHeaders during the loop, but that does not change the rows being read.
        strRows = Split(strHeaders.ToString, vbCrLf)
        ' Resetting the count to 0 discards all earlier headers, so the arrays are refilled only
        ' from this text.
        NoHeaders = 0
        For i = 0 To UBound(strRows)
            If (Len(strRows(i)) > 0) Then
                'replace tabs with spaces
                strRows(i) = Replace(strRows(i), vbTab, " ")
                'is the first character of the row a space
                iFirstSem = InStr(1, strRows(i), ":")
                ' A row with a colon that does not start with a space (tabs were just turned into
                ' spaces) starts a new header. If the name appeared before, SetHeaderValue
                ' replaces its value, so repeated headers such as Received keep only their last
                ' occurrence.
                If (iFirstSem > 0) And (Not Mid(strRows(i), 1, 1) = " ") Then
                    strName = Trim(Mid(strRows(i), 1, iFirstSem - 1))
                    strValue = Mid(strRows(i), iFirstSem + 1)
                    SetHeaderValue(strName, strValue)
                Else
                    ' Any other row is a continuation. It is added, after a space, to the header
                    ' named most recently. Continuation rows before the first named header find no
                    ' match and are dropped.
                    strValue = Trim(strRows(i))
                    iHeader = HeaderNumber(strName)
                    If iHeader > 0 Then
                        Values(iHeader) = Values(iHeader) & " " & Trim(strRows(i))
                        RefreshStrHeader()
                    End If
                End If
            End If
        Next
        Exit Sub
L_Err:
        SystemError("LoadHeaders", "")

    End Sub
    Public Function GetKeyword(ByVal Index As Integer) As String
        On Error GoTo L_Err
        ' The index is split once at ", " into "count word" entries, highest count first, and
        ' reused by later calls. Index 0 is the top keyword, and an index past the end returns "".
        If strKeywordsArrayInited = False Then
            strKeywordsArray = Split(WordIndexWithCountSorted, ", ")
            strKeywordsArrayInited = True
        End If
        If Index > UBound(strKeywordsArray) Then
            Return ""
        End If
        Return Trim(strKeywordsArray(Index))
L_Err:
        SystemError("GetKeyword", "")
        ' Errors, such as a negative index, are logged and return Nothing.
        Return Nothing
    End Function


    Private Function CreateMessageIndex(Optional ByVal IncludeCount As Boolean = False, _
                                    Optional ByVal SortByCount As Boolean = False _
                                    , Optional ByRef Top As Short = 0) As String
        'adds every alphanumeric string longer than 2 characters
        'and less than 25
        'that is not a common word to the collection with a count
        Dim i As Short
        Dim strWord As String
        Dim pos As Integer
        Dim r As Integer
        Dim v1() As String
        Dim strValues() As String = {""}
        Dim No As Integer
        Dim counts() As Integer = {0}
        Dim sb As System.Text.StringBuilder
        Dim AddAge As Integer
        Dim URLS() As String = {""}
        Dim NoofURLs As Short
        Dim found As Boolean
        sb = New System.Text.StringBuilder
        On Error GoTo L_Err
        'parse message and extract url's
        Dim StrSearch As String
        ' Only the first "FW:" test is case-sensitive; every occurrence is removed from the
        ' subject before the body is added to the search text.
        If InStr(1, Subject, "FW:") > 0 Then
            StrSearch = Replace(Subject, "FW:", "")
        Else
            StrSearch = Subject
        End If
        StrSearch = StrSearch & " " & Body
        AddAge = 4
        pos = InStr(1, StrSearch, "http://", CompareMethod.Text)
        If pos = 0 Then
            pos = InStr(1, StrSearch, "https://", CompareMethod.Text)
        Else
            AddAge = 7
        End If
        If pos = 0 Then
            pos = InStr(1, StrSearch, "www.", CompareMethod.Text)
        Else
            AddAge = 8
        End If
        Dim NewPos As Integer
        If pos > 0 Then
            Do
                For NewPos = pos + AddAge To Len(StrSearch)
                    If NoneAlphaNumericChar(Asc(Mid(StrSearch, NewPos, 1))) Then
                        Exit For
                    End If
                Next
                If NewPos = 0 Then NewPos = Len(StrSearch)
                ' The URL runs from its start up to the first character that NoneAlphaNumericChar
                ' accepts. Because the scan starts AddAge characters in, each match is at least 4
                ' characters long, and replacing every copy of it with a space lets the next
                ' search move on, so the loop ends.
                strWord = Mid(StrSearch, pos, NewPos - pos)
                StrSearch = Replace(StrSearch, strWord, " ", , , CompareMethod.Text)
                ' The stored form drops everything from the last "?", one trailing "/", and case,
                ' and then goes through DNSDomain. Only non-empty results are kept, with
                ' duplicates skipped in the 1-based URLS list.
                i = InStrRev(strWord, "?")
                If i > 0 Then
                    strWord = Mid(strWord, 1, i - 1)
                End If
                If Mid(strWord, Len(strWord), 1) = "/" Then
                    strWord = Mid(strWord, 1, Len(strWord) - 1)
                End If
                strWord = LCase$(strWord)
                strWord = DNSDomain(strWord)
                If Len(strWord) > 0 Then
                    found = False
                    For r = 1 To NoofURLs
                        If URLS(r) = strWord Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        NoofURLs = NoofURLs + 1
                        ReDim Preserve URLS(NoofURLs)
                        URLS(NoofURLs) = strWord
                    End If
                End If
                AddAge = 4
                pos = InStr(1, StrSearch, "http://", CompareMethod.Text)
                If pos = 0 Then
                    pos = InStr(1, StrSearch, "https://", CompareMethod.Text)
                Else
                    AddAge = 7
                End If
                If pos = 0 Then
                    pos = InStr(1, StrSearch, "www.", CompareMethod.Text)
                Else
                    AddAge = 8
                End If
            Loop While pos
        End If
        ' ASCII punctuation and control characters become spaces, keeping space, "$" and "-" (32,
        ' 36, 45). The other ranges clear [ \ ] ^ _, { | } ~ and : ; < = > ?. The "@" and "`"
        ' characters are left in place.
        For i = 1 To 47
            If Not ((i = 32) Or (i = 36) Or (i = 45)) Then
                If InStr(1, StrSearch, Chr(i), CompareMethod.Binary) > 0 Then
                    StrSearch = Replace(StrSearch, Chr(i), " ")
                End If
            End If
        Next i
        For i = 91 To 95
            If InStr(1, StrSearch, Chr(i), CompareMethod.Binary) > 0 Then
                StrSearch = Replace(StrSearch, Chr(i), " ")
            End If
        Next i
        For i = 123 To 126
            If InStr(1, StrSearch, Chr(i), CompareMethod.Binary) > 0 Then
                StrSearch = Replace(StrSearch, Chr(i), " ")
            End If
        Next i
        For i = 58 To 63
            If InStr(1, StrSearch, Chr(i), CompareMethod.Binary) > 0 Then
                StrSearch = Replace(StrSearch, Chr(i), " ")
            End If
        Next i
        'add all the URL's to the end of the search string
        For i = 1 To NoofURLs
            StrSearch = StrSearch & " " & URLS(i)
        Next
        ' Runs of spaces are collapsed only below 200000 characters. For longer text the split
        ' gives empty entries, which the length check below skips.
        If Len(StrSearch) < 200000 Then
            Dim regEx As New Regex("[ ]+", RegexOptions.Multiline)
            StrSearch = regEx.Replace(StrSearch, " ")
        End If
        v1 = Split(StrSearch)
        Dim X As Integer
        Dim theLength As Short
        ' Each word is lowercased. Numbers and dates are skipped, trailing dots are stripped one
        ' by one (a lone "." stays), and words containing "---" or "===" are dropped. Only words
        ' of 3 to 24 characters that CommonWord rejects are counted.
        For X = 0 To UBound(v1)
            If Len(v1(X)) > 0 Then
                strWord = Trim(LCase(v1(X)))
                If (Not IsNumeric(strWord)) And (Not IsDate(strWord)) Then
                    Do
                        theLength = Len(strWord)
                        If Mid(strWord, theLength, 1) = "." Then
                            If Len(strWord) > 1 Then
                                strWord = Mid(strWord, 1, theLength - 1)
                            Else
                                theLength = 0
                            End If
                        Else
                            theLength = 0
                        End If
                    Loop While theLength
                    If (InStr(1, strWord, "---") > 0 Or _
                         InStr(1, strWord, "===") Or _
                         InStr(1, strWord, "===")) Then strWord = ""

                    If (Len(strWord) > 2) And (Len(strWord) < 25) Then
                        'does string contain a common word
                        If Not (CommonWord(strWord)) Then
                            found = False
                            ' Counting uses a linear search of the 1-based strValues and counts
                            ' arrays, which are kept in step. Index 0 holds a placeholder and is
                            ' left out of the sorts.
                            For r = 1 To No
                                If strWord = strValues(r) Then
                                    counts(r) = counts(r) + 1
                                    found = True
                                    Exit For
                                End If
                            Next r
                            If Not found Then
                                No = No + 1
                                ReDim Preserve strValues(No)
                                ReDim Preserve counts(No)
                                strValues(No) = strWord
                                counts(No) = 1
                            End If

                        End If
                    End If
                End If
            End If
        Next X
        If No > 0 Then
            If SortByCount Then
                ' Counts are prefixed and the strings sorted by numeric count, then reversed, so
                ' higher counts come first: "10 beta" lands ahead of "9 alpha".
                For r = 1 To No
                    strValues(r) = CStr(counts(r)) & " " & strValues(r)
                Next
                ' Only strValues is reversed, so counts is left ascending and no longer lines up
                ' with it. That is why the output for the count-sorted variants reads the counts
                ' from the prefixed strings, not from counts.
                Array.Sort(counts, strValues, 1, No)
                Array.Reverse(strValues, 1, No)
            Else
                ' Alphabetical order uses the default string comparison, with counts moved along
                ' as paired items.
                Array.Sort(strValues, counts, 1, No)
            End If
            ' Top keeps only the first Top entries of the sorted order; 0 keeps all of them.
            If (Top > 0) And (No > Top) Then No = Top
            For r = 1 To No
                ' The four layouts come out as, for example: no count and unsorted "alpha beta";
                ' no count and sorted "beta alpha" (prefix removed); count and unsorted "2 alpha,
                ' 1 beta"; count and sorted "10 beta , 9 alpha", with a space before each comma.
                If IncludeCount And Not SortByCount Then
                    If r > 1 Then
                        sb.Append(", ")
                    End If
                    sb.Append(CStr(counts(r)) & " " & strValues(r))
                Else
                    If Not IncludeCount Then 'remove leading counts
                        i = InStr(1, strValues(r), " ")
                        If i > 0 Then
                            strValues(r) = Mid(strValues(r), i + 1)
                        End If
                    Else
                        If r > 1 Then
                            sb.Append(", ")
                        End If
                    End If
                    sb.Append(strValues(r) & " ")
                End If
            Next r
            CreateMessageIndex = Trim(sb.ToString)
        Else
            CreateMessageIndex = ""
        End If
        Exit Function
L_Err:
        SystemError("CreateMessageIndex", "")
        ' After logging, execution continues with the statement after the one that failed, so a
        ' bad word or URL does not abandon the whole index.
        Resume Next
    End Function

    Public Sub New()
        On Error Resume Next
        Attachments = New colMSGAttachments
        RelatedItems = New colMSGAttachments
        ExtractedFields = New colMSGFields
        strHeaders = New System.Text.StringBuilder
        strLog = New System.Text.StringBuilder
        ' The arrays start with slots 0 and 1, and NoHeaders stays 0 until a header is added.
        ReDim Headers(1)
        ReDim Values(1)
        Dated = Now
        OrigDate = Now
        ExtractPoint = 1
        ExtractPointSubject = 1
        SQLSuccess = False
        Executed = False
        LastError = ""
        ErrorCount = 0
        TriggerAddToLocalStore = True
        IsRead = True
        ' The initial MessageID is a new GUID stored through the property, so brackets are
        ' stripped. The same value seeds LinkGUID.
        MessageID = GetGUID()
        strGUID = MessageID
    End Sub

End Class
