' Holds the state of one client connection: the raw buffers, the parts of the HTTP request, and
' the form fields a request can carry. SplitQueryString first resets the request fields through
' ClearFields and then parses Query. SplitPostData parses PostData into the same fields, or keeps
' the body as raw XML. Both parsers route each name=value pair through SetField, which URL-decodes
' the value and stores it by its lower-cased name. Only SplitQueryString clears fields, so calling
' it after SplitPostData would wipe the posted values. URL rebuilds a query string from a subset
' of the fields.
Option Strict Off
Option Explicit On

Public Class clsUserClient
    Public INBuffer As String
    Public OUTBuffer As String
    Public Path As String
    Public Page As String
    Public EXT As String
    Public Query As String
    Public Headers As String
    Public PostData As String
    Public HTTPResponseCode As Short
    Public HTTPMethod As String
    Public HTTPVersion As String
    Public UserAgent As String
    Public Host As String
    Public RemoteHost As String
    Public KeepAlive As Boolean
    Public ContentLength As Integer
    Public User As clsUser
    Public IsClientUser As Boolean
    Public ConnectionID As Short
    Public ForConnectionID As Short
    ''' <summary>
    ''' Both timestamps start at the moment the object is created.
    ''' </summary>
    Public ConnectedOn As Date = Now
    Public LastTime As Date = Now
    Public AdminVersion As String
    Public Admin As Boolean
    Public LocalIP As Boolean
    Public QueryServer As Boolean
    Public EdgeServer As Boolean
    Public PushNotification As Boolean
    Public Enum StatusType
        REQSTAT_DISCONNECTED
        REQSTAT_CONNECTED
        REQSTAT_HEADERS
        REQSTAT_POSTDATA
    End Enum
    Public Status As StatusType
    Public AuthUser As String
    Public AuthPass As String
    Public AuthSerialHash As String
    Public AccountID As String
    Public TriggerID As String
    Public FolderID As String
    Public UserID As String
    Public OrganizationID As String
    Public ParentFolderID As String
    Public MoveToFolderID As String
    Public SnippetID As String
    Public Email As String
    Public RecordNo As Integer
    Public Folder As String
    Public MessageUID As String
    Public FileName As String
    Public XML As String
    Public FromDate As Date
    Public ToDate As Date
    Public FromRow As Integer
    Public ToRow As Integer
    Public SearchText As String
    Public ErrorsOnly As Boolean
    Public MatchesOnly As Boolean
    Public NodeType As String
    Public NodeName As String
    Public NodeBuild As String
    Public NodeMessagesProcessed As Integer
    Public NodeBytesProcessed As Decimal
    Public NodeStartedOn As Integer
    Public NodeLastMessage As Integer
    Public NodeMessagesOutgoing As Integer
    ''' <summary>
    ''' SplitQueryString uses these two: a single quote toggles quoted mode, and an ampersand splits
    ''' fields only outside quotes.
    ''' </summary>
    Private Quote As String = "'"
    Private AndSign As String = "&"

    ''' <summary>
    ''' Data is passed ByRef, so the caller's copy is decoded too. Field names must already be
    ''' lower-case. Unknown names are ignored, which leaves the fields unchanged.
    ''' </summary>
    Private Sub SetField(ByVal Field As String, ByRef Data As String)
        On Error Resume Next
        Data = URLDecode(Data)
        Select Case Field
            Case "username"
                AuthUser = Data
            Case "password"
                AuthPass = Data
            Case "snhash"
                AuthSerialHash = Data
            Case "accountid"
                AccountID = Data
            Case "triggerid"
                TriggerID = Data
            Case "folderid"
                FolderID = Data
            Case "parentid"
                ParentFolderID = Data
            Case "clientid"
                ' Val gives 0 for text that does not start with a number, rather than raising an
                ' error.
                ForConnectionID = Val(Data)
            Case "userid"
                UserID = Data
            Case "snippetid"
                SnippetID = Data
            Case "folder"
                Folder = Data
            Case "email"
                Email = Data
            Case "recordno"
                RecordNo = Val(Data)
            Case "movetofolderid"
                MoveToFolderID = Data
            Case "messageuid"
                MessageUID = Data
            Case "xml"
                XML = Data
            Case "fromdate"
                ' If DateValue here, or CInt below, fails on bad text, Resume Next skips the
                ' assignment. The field then keeps its earlier value, such as the ClearFields
                ' default.
                FromDate = DateValue(Data)
            Case "todate"
                ToDate = DateValue(Data)
            Case "errorsonly"
                ' Only "y", in either case, counts as True; "yes" or "1" give False.
                ErrorsOnly = IIf(LCase(Data) = "y", True, False)
            Case "matchesonly"
                MatchesOnly = IIf(LCase(Data) = "y", True, False)
            Case "searchtext", "text"
                SearchText = Data
            Case "fromrow"
                FromRow = CInt(Data)
            Case "torow"
                ToRow = CInt(Data)
            Case "organizationid"
                OrganizationID = Data
            Case "nodename"
                NodeName = Data
            Case "nodetype"
                NodeType = Data
        End Select
    End Sub

    ''' <summary>
    ''' Adds each non-empty field and a positive RecordNo in a fixed order; only username, password
    ''' and messageuid are URL-encoded. For example, with AccountID empty, FolderID "F1" and
    ''' RecordNo 5, the result is "?folderid=F1&amp;recordno=5". With every field empty it is just
    ''' "?".
    ''' </summary>
    Public Function URL() As String
        Dim Ret As String

        On Error Resume Next
        Ret = ""
        If Len(AccountID) > 0 Then Ret = "accountid=" & AccountID
        If Len(TriggerID) > 0 Then Ret = Ret & "&triggerid=" & TriggerID
        If Len(FolderID) > 0 Then Ret = Ret & "&folderid=" & FolderID
        If Len(MoveToFolderID) > 0 Then Ret = Ret & "&movetofolderid=" & MoveToFolderID
        If Len(UserID) > 0 Then Ret = Ret & "&userid=" & UserID
        If Len(AuthUser) > 0 Then Ret = Ret & "&username=" & URLEncode(AuthUser)
        If Len(AuthPass) > 0 Then Ret = Ret & "&password=" & URLEncode(AuthPass)
        If RecordNo > 0 Then Ret = Ret & "&recordno=" & RecordNo
        If Len(MessageUID) > 0 Then Ret = Ret & "&messageuid=" & URLEncode(MessageUID)
        ' When AccountID is empty the first appended piece starts with "&", which is stripped
        ' here.
        If Mid(Ret, 1, 1) = "&" Then Ret = Mid(Ret, 2)
        Ret = "?" & Ret
        URL = Ret
    End Function

    ''' <summary>
    ''' Resets only the request-specific fields; credentials, node fields and connection data keep
    ''' their values. An unset date range spans 2000-01-01 to 2100-12-12.
    ''' </summary>
    Private Sub ClearFields()
        On Error Resume Next
        AccountID = ""
        TriggerID = ""
        UserID = ""
        FolderID = ""
        Folder = ""
        Email = ""
        RecordNo = 0
        MoveToFolderID = ""
        ParentFolderID = ""
        MessageUID = ""
        XML = ""
        FromDate = DateSerial(2000, 1, 1)
        ToDate = DateSerial(2100, 12, 12)
        FromRow = 0
        ToRow = 0
        SearchText = ""
        ErrorsOnly = False
        MatchesOnly = False
        ForConnectionID = 0
        OrganizationID = ""
        SnippetID = ""
    End Sub

    Public Sub SplitPostData()
        Dim pos As Integer
        Dim Field As String
        Dim Data As String
        Dim i As Short
        Dim Fields() As String
        Dim FoundPost As Boolean

        On Error GoTo Crash
        XML = ""
        ' Drops one trailing CR-LF, so "a=1" & vbNewLine becomes "a=1". Bodies of two characters
        ' or fewer are left as they are.
        If Len(PostData) > 2 Then
            If Mid(PostData, Len(PostData) - 1) = vbNewLine Then PostData = Mid(PostData, 1, Len(PostData) - 2)
        End If
        ' Bodies from this agent (its UserAgent names Email2DB) are taken as raw XML without field parsing.
        If InStr(UserAgent, "Email2DB") > 0 Then
            XML = PostData
            Exit Sub
        End If
        ' A piece without "=" is skipped. Fields already set by SplitQueryString stay unless the
        ' body repeats them.
        Fields = Split(PostData, "&")
        For i = 0 To UBound(Fields)
            If Len(Fields(i)) > 0 Then
                pos = InStr(1, Fields(i), "=")
                If pos > 0 Then
                    Field = LCase(Mid(Fields(i), 1, pos - 1))
                    Data = Mid(Fields(i), pos + 1)
                    SetField(Field, Data)
                    FoundPost = True
                End If
            End If
        Next
        ' A body with no name=value pair, such as a bare XML document, is kept whole in XML. Once
        ' any pair is found, XML is set only by an explicit xml field.
        If Not FoundPost Then
            If Len(XML) = 0 Then XML = PostData
        End If
        Exit Sub
' The error is logged and execution resumes at the next statement, so the remaining fields are
' still parsed.
Crash:
        SystemError("clsUserClient.SplitPostData", "")
        Resume Next
    End Sub

    ''' <summary>
    ''' Splits Query by hand rather than with Split, so that an ampersand inside single quotes stays
    ''' part of the value.
    ''' </summary>
    Public Sub SplitQueryString()
        Dim [Char] As String
        Dim pos As Integer
        Dim Field As String
        Dim Data As String
        Dim i As Short
        Dim Valid As Boolean
        Dim Len As Integer
        Dim Begin As Integer
        ' Index 0 holds an unused empty entry; parsed pieces start at 1, and i ends as their
        ' count.
        Dim Fields() As String = {""}
        Dim n As Short

        On Error GoTo Crash
        ClearFields()
        i = 0
        ' The local Len shadows the Len function, hence Strings.Len. The same variable is reused
        ' later as the loop index.
        Len = Strings.Len(Query)
        If Len = 0 Then Exit Sub
        Begin = 1
        For pos = 1 To Len
            [Char] = Mid(Query, pos, 1)
            ' For example, "searchtext='a&b'&folderid=7" splits into "searchtext='a&b'" and
            ' "folderid=7", because the first ampersand lies between quotes. The quotes remain in
            ' the value.
            If [Char] = Quote Then Valid = Not Valid
            If [Char] = AndSign Then
                If Not Valid Then
                    i = i + 1
                    ReDim Preserve Fields(i)
                    Fields(i) = Mid(Query, Begin, pos - Begin)
                    Begin = pos + 1
                End If
            End If
        Next
        ' After the loop pos is Len + 1, so this keeps any text after the last splitting
        ' ampersand; a trailing "&" adds nothing.
        If pos > Begin Then
            i = i + 1
            ReDim Preserve Fields(i)
            Fields(i) = Mid(Query, Begin, Len + 1 - Begin)
        End If
        For Len = 1 To i
            n = InStr(1, Fields(Len), "=")
            If n > 0 Then
                Field = LCase(Mid(Fields(Len), 1, n - 1))
                Data = Mid(Fields(Len), n + 1)
                SetField(Field, Data)
            End If
        Next
        Exit Sub
' An error ends parsing without logging and keeps whatever fields were already set.
Crash:
        i = 0
    End Sub

End Class
