Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net
Imports System.Web.HttpUtility
Imports System.io
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Security

''' <summary>
''' Email2DBWS is an ASMX web service whose web methods return plain strings: "OK" or a payload on
''' success, and text starting with "Error:" on failure. A few methods return Nothing and set
''' LastError instead. Every web method calls InitSettings(False) before touching stored data. Most
''' web methods authenticate either with a registration key string or with a username and password
''' through MetaGetUser. Incoming messages go through PostData, and organization and user changes
''' are relayed as XML through PostToServer and GetFromServer.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Web.Services.WebServiceAttribute(Namespace:="http://www.mailstore-vendor.example/webservices")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class Email2DBWS
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Reads a row of Organizations from both the message store and the metadata database and
    ''' returns "OK" only when both reads yield a row. Otherwise the error text names whichever
    ''' store failed, and both are named when both fail.
    ''' </summary>
    <WebMethod(Description:="Tests that the web services can read from the Message Store and MetaData.")> _
    Public Function Test(ByVal Authentication As String) As String
        Try
            ' Settings are initialized before the key comparison and the database reads, and a
            ' False result ends the call.
            If Not InitSettings(False) Then Return "Error:Could Not Init"
            ' The key is trimmed and lowercased, so " ABC12 " is compared as "abc12", and it can
            ' only match registered values that are themselves lowercase.
            Authentication = Authentication.Trim.ToLower
            ' Three keys are accepted: the registered serial hash, the registered serial itself,
            ' or the fixed support string. Anything else is refused before any database access.
            If Authentication <> RegisteredSerialHash And Authentication <> RegisteredSerial And Authentication <> "your-support-key" Then Return "Error:Access Denied"
            Dim DR As DataRow
            Dim DRMD As DataRow
            DR = GetMessageStoreDataRow("SELECT * FROM Organizations")
            DRMD = GetMetaDataRow("SELECT * FROM Organizations")
            ' Both rows are read before this test, so a failure in one store still lets the other
            ' be reported. A Nothing row counts as a failed read even when the table merely has no
            ' rows.
            If DR IsNot Nothing And DRMD IsNot Nothing Then Return "OK"
            Dim Err As String = ""
            If DR Is Nothing Then Err = "Could not read from message store. "
            If DRMD Is Nothing Then Err &= "Could not read from meta data."
            Return "Error:" & Err
        Catch
            ' The legacy Err object carries the description of the exception caught here, so the
            ' caller sees that message after the "Error:" prefix.
            Return "Error:" & Err.Description
        End Try

    End Function

    ''' <summary>
    ''' Checks that the account exists, belongs to the caller's organization and has its drop box
    ''' enabled. It then builds a Chilkat.Email, adds the routing headers and returns PostData's
    ''' result.
    ''' </summary>
    <WebMethod(Description:="Adds a new message to be processed by Email2DB.")> _
    Public Function AddMessage(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String) As String
        Try

            ' Empty message text or account ID is rejected before any settings or database work.
            If MimeText.Length = 0 Then Return "Error:No Message Text"
            If AccountID.Length = 0 Then Return "Error:No AccountID Specified"
            If Not InitSettings(False) Then
                Return "Error:Not Configured From AddMessage"
            End If
            ' The authenticated user's OrganizationID becomes the scope for which accounts may
            ' receive messages.
            Dim U As clsUser = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"
            Dim Account As clsAccount = MetaGetAccount(AccountID)
            If Account Is Nothing Then Return "Error:Account does not exist"
            ' An account of another organization is refused even with valid credentials, so users
            ' can only drop messages into their own organization's accounts.
            If Account.OrganizationID <> U.OrganizationID Then Return "Error:Account not assigned to user"
            ' Only accounts with DropBox enabled accept messages through this service.
            If Not Account.DropBox Then Return "Error:Client not enabled for this Account"

            Dim Email As New Chilkat.Email

            Dim IsRFC822 As Boolean = False
            ' When ISRFC finds a header block, a TriggerID header inside the message overrides the
            ' argument. For example, an argument "5" with header "Email2DB-TriggerID: 9" ends up
            ' as "9".
            If ISRFC(MimeText) Then
                Email.SetFromMimeText(MimeText)
                Dim T As String = Email.GetHeaderField("Email2DB-TriggerID")
                If T Is Nothing Then T = ""
                If T.Length > 0 Then TriggerID = T
                ' Keeps TriggerID non-Nothing for the Length test below when the argument was
                ' Nothing and the message carried no trigger header.
                If TriggerID Is Nothing Then TriggerID = ""
            Else
                ' Text without a header block becomes the body of an otherwise empty message, so
                ' the subject and recipient are filled from the account's drop-box settings below.
                Email.Body = MimeText
            End If


            Dim S As String
            ' PostData reads this header back to fill the AccountID column, so it has to be added
            ' before PostData is called.
            Email.AddHeaderField("Email2DB-AccountID", AccountID)
            ' Three cases for Email2DB-Source: a Nothing result gets "WebService", an empty value
            ' gets "Client", and any non-empty value already in the MIME is kept.
            S = Email.GetHeaderField("Email2DB-Source")
            If S IsNot Nothing Then
                If S.Length = 0 Then
                    Email.AddHeaderField("Email2DB-Source", "Client")
                End If
            Else
                Email.AddHeaderField("Email2DB-Source", "WebService")
            End If

            ' Writing TriggerID as a header is what makes PostData store Processed as 0 rather
            ' than 99 for this message.
            If TriggerID.Length > 0 Then Email.AddHeaderField("Email2DB-TriggerID", TriggerID)
            ' A missing subject or recipient list is filled from the account's DropBoxSubject and
            ' DropBoxToAddress, the address being added with an empty display name.
            If Email.Subject.Length = 0 Then Email.Subject = Account.DropBoxSubject
            If Email.NumTo = 0 Then Email.AddTo("", Account.DropBoxToAddress)
            Return PostData(Email)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as AddMessage, except that the headers arrive in their own argument
    ''' and are prefixed to MimeText. When Headers is empty, the text becomes a plain body and no
    ''' TriggerID is read from MIME.
    ''' </summary>
    <WebMethod(Description:="Adds a new message to be processed by Email2DB with headers specified in own field.")> _
    Public Function AddMessageAndHeaders(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String, ByVal Headers As String) As String
        Try

            If MimeText.Length = 0 Then Return "Error:No Message Text"
            If AccountID.Length = 0 Then Return "Error:No AccountID Specified"
            If Not InitSettings(False) Then
                Return "Error:Not Configured From AddMessage"
            End If
            Dim U As clsUser = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"
            Dim Account As clsAccount = MetaGetAccount(AccountID)
            If Account Is Nothing Then Return "Error:Account does not exist"
            If Account.OrganizationID <> U.OrganizationID Then Return "Error:Account not assigned to user"
            If Not Account.DropBox Then Return "Error:Client not enabled for this Account"

            Dim Email As New Chilkat.Email

            Dim IsRFC822 As Boolean = False
            If Headers.Length > 0 Then
                ' A blank line must separate headers from body. For example, "X-A: 1" gets two
                ' CRLFs appended, so MimeText is parsed as the body rather than as more headers.
                ' Headers already ending in CRLF CRLF are used unchanged.
                If Right(Headers, 4) <> vbCrLf & vbCrLf Then Headers &= vbCrLf & vbCrLf
                Email.SetFromMimeText(Headers & MimeText)
                Dim T As String = Email.GetHeaderField("Email2DB-TriggerID")
                If T Is Nothing Then T = ""
                If T.Length > 0 Then TriggerID = T
                If TriggerID Is Nothing Then TriggerID = ""
            Else
                Email.Body = MimeText
            End If

            Dim S As String
            Email.AddHeaderField("Email2DB-AccountID", AccountID)
            S = Email.GetHeaderField("Email2DB-Source")
            If S IsNot Nothing Then
                If S.Length = 0 Then
                    Email.AddHeaderField("Email2DB-Source", "Client")
                End If
            Else
                Email.AddHeaderField("Email2DB-Source", "WebService")
            End If

            If TriggerID.Length > 0 Then Email.AddHeaderField("Email2DB-TriggerID", TriggerID)
            If Email.Subject.Length = 0 Then Email.Subject = Account.DropBoxSubject
            If Email.NumTo = 0 Then Email.AddTo("", Account.DropBoxToAddress)
            Return PostData(Email)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function


    ''' <summary>
    ''' Accepts a complete message relayed by an edge server. Unlike AddMessage, it makes no account
    ''' checks and adds no headers, so PostData relies on the Email2DB headers already present in
    ''' the MIME.
    ''' </summary>
    <WebMethod(Description:="Adds a new message sent from an Edge Server to be processed by Email2DB.")> _
    Public Function AddMessageFromEdge(ByVal Authentication As String, ByVal MimeText As String) As String
        Try
            If Not InitSettings(False) Then
                Return "Error:Not Configured From AddMessage"
            End If
            Authentication = Authentication.Trim.ToLower
            ' Only the serial hash is accepted here, not the plain serial or the support string.
            If Authentication <> RegisteredSerialHash Then Return "Error:Access denied"
            Dim Email As New Chilkat.Email
            ' Line breaks that arrived as XML character references are turned back into CRLF,
            ' covering the spellings "&#x0d;&#x0a;", "&#xd;&#xa;" and "&#13;&#10;", so the MIME
            ' parser sees real line ends.
            MimeText = MimeText.Replace("&#x0d;&#x0a;", vbCrLf)
            MimeText = MimeText.Replace("&#xd;&#xa;", vbCrLf)
            MimeText = MimeText.Replace("&#13;&#10;", vbCrLf)
            Email.SetFromMimeText(MimeText)

            Return PostData(Email)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Writes one MessageLog row through ExecuteMessageStoreSQL and returns that function's result
    ''' string.
    ''' </summary>
    <WebMethod(Description:="Adds a new log entry.")> _
    Public Function AddToLog(ByVal Authentication As String, ByVal MessageText As String, ByVal MessageRecordNo As String, ByVal MessageUID As String, ByVal OrganizationID As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal Source As String, ByVal NodeName As String, ByVal NodeType As String) As String
        Try
            If Not InitSettings(False) Then
                Return "Error:Not Configured From AddTLog"
            End If
            Authentication = Authentication.Trim.ToLower
            ' Accepts the serial hash or the fixed support string, but not the plain registered
            ' serial that Test accepts.
            If Authentication <> RegisteredSerialHash And Authentication <> "your-support-key" Then Return "Error:Access denied"

            'Determine if * for been encrypted text
            Dim Encrypted As Boolean = False
            ' A leading "*" flags the text as encrypted: the marker is removed and 1 is stored in
            ' the Error column. For example, "*abc" is stored as "abc" with 1.
            If Mid(MessageText, 1, 1) = "*" Then Encrypted = True : MessageText = Mid(MessageText, 2)
            Dim NodeTypeInt As Integer = 0
            Dim SQL As String
            ' Known node type names map to codes 1 to 6, and the match is case sensitive. Any
            ' other value, including "edge" in lower case, stores 0 and blanks NodeName.
            Select Case NodeType
                Case "Edge"
                    NodeTypeInt = 1
                Case "Message"
                    NodeTypeInt = 2
                Case "Mail"
                    NodeTypeInt = 3
                Case "IMAP"
                    NodeTypeInt = 4
                Case "POP3"
                    NodeTypeInt = 5
                Case "Query"
                    NodeTypeInt = 6
                Case Else
                    NodeTypeInt = 0
                    NodeName = ""
            End Select
            ' Single quotes are doubled so the text fits inside a quoted SQL literal, and CRLF
            ' pairs become spaces so an entry stays on one line. For example, "it's" CRLF "ok"
            ' becomes "it''s ok".
            MessageText = Strings.Replace(MessageText, "'", "''")
            MessageText = Strings.Replace(MessageText, vbCrLf, " ")
            ' Val turns the record number into a number, giving 0 for "abc" and 12 for "12x". The
            ' timestamp is the server's local time formatted as "yyyy-MM-dd HH:mm:ss".
            SQL = "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)" _
                & " VALUES (" _
                & Val(MessageRecordNo).ToString & "," _
                & "'" & MessageUID & "'," _
                & "'" & OrganizationID & "'," _
                & "'" & AccountID & "'," _
                & "'" & TriggerID & "'," _
                & "'" & Source & "'," _
                & NodeTypeInt.ToString & "," _
                & "'" & NodeName & "'," _
                & "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'," _
                & IIf(Encrypted, "1", "0") _
                & "," _
                & "'" & MessageText & "')"

            Return ExecuteMessageStoreSQL(SQL)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Treats text as MIME when it contains a blank line and the first line before it holds a
    ''' colon. "From: a", CRLF, "To: b", blank line, "Hi" is MIME, while "Hello", blank line, "body"
    ''' is not. The header part needs at least two lines: "Subject: x" directly followed by the
    ''' blank line returns False, because no CRLF remains inside the header part. Any exception also
    ''' yields False.
    ''' </summary>
    Private Function ISRFC(ByRef MimeText As String) As Boolean
        Try
            Dim Headers As String = ""
            Dim FirstLine As String = ""
            ' Assigning the function name sets the default result, so every path that does not
            ' reach Return True ends as False.
            ISRFC = False
            Dim S As Long = InStr(MimeText, vbCrLf & vbCrLf)
            If S > 0 Then
                Headers = Mid(MimeText, 1, S - 1)
                S = InStr(Headers, vbCrLf)
                If S > 0 Then
                    FirstLine = Mid(Headers, 1, S - 1)
                    If InStr(FirstLine, ":") > 0 Then Return True
                End If
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues a message by inserting one EdgeQueue row whose Mime column holds EML.GetMime, with
    ''' the other columns taken from the Email2DB headers and Message-ID. Returns "OK", or the
    ''' exception text followed by " From PostData".
    ''' </summary>
    Private Function PostData(ByRef EML As Chilkat.Email) As String
        Dim SQL As String
        Dim Conn As System.Data.SqlClient.SqlConnection
        Dim ConnEdge As SQLite.SQLiteConnection
        Dim Command As System.Data.SqlClient.SqlCommand
        Dim CommandEdge As SQLite.SQLiteCommand

        SQL = "INSERT INTO EdgeQueue(AccountID,Source,UID,DateAdded,MessageDate,ValidateActionID,ValidateInputFieldsXML,ValidateExpires,Processed,Mime)" _
             & " VALUES (@AccountID,@Source,@UID,@DateAdded,@MessageDate,@ValidateActionID,@ValidateInputFieldsXML,@ValidateExpires,@Processed,@Mime)"

        Dim TriggerID As String
        ' The source, trigger and UID values are replaced with empty strings when Nothing, while
        ' AccountID goes into its parameter exactly as read.
        Dim AccountID As String = EML.GetHeaderField("Email2DB-AccountID")
        TriggerID = EML.GetHeaderField("Email2DB-TriggerID")
        Dim S As String = EML.GetHeaderField("Email2DB-Source")
        Dim UID As String = EML.GetHeaderField("Message-ID")
        If S Is Nothing Then S = ""
        If TriggerID Is Nothing Then TriggerID = ""
        If UID Is Nothing Then UID = ""
        ' An empty source defaults to "Client". A message without a Message-ID gets a new GUID,
        ' which is also added as a header so that the stored MIME and the UID column agree.
        If Len(S) = 0 Then S = "Client"
        If UID.Length = 0 Then UID = System.Guid.NewGuid.ToString : EML.AddHeaderField("Message-ID", UID)

        ' DBServerType 99 selects the SQLite edge database, and every other value uses SQL Server.
        ' Both branches bind the same ten parameters, and Exit Function keeps the SQLite path from
        ' also writing to SQL Server.
        If DBServerType = 99 Then
            Try
                ConnEdge = New SQLite.SQLiteConnection(DBConnectionStringEdge)
                ConnEdge.Open()
                CommandEdge = New SQLite.SQLiteCommand(SQL, ConnEdge)
                CommandEdge.Parameters.AddWithValue("@AccountID", AccountID)
                CommandEdge.Parameters.AddWithValue("@Source", S)
                CommandEdge.Parameters.AddWithValue("@UID", UID)
                ' DateAdded is the server's current time, while MessageDate is the message's own
                ' date as Chilkat reports it in local time.
                CommandEdge.Parameters.AddWithValue("@DateAdded", Now)
                CommandEdge.Parameters.AddWithValue("@MessageDate", EML.LocalDate)
                CommandEdge.Parameters.AddWithValue("@ValidateActionID", "")
                CommandEdge.Parameters.AddWithValue("@ValidateInputFieldsXML", "")
                ' The validation fields start empty, and their expiry is set ten years after
                ' today's date.
                CommandEdge.Parameters.AddWithValue("@ValidateExpires", DateAdd("yyyy", 10, Now.Date))
                ' Processed is 0 when a trigger ID is known and 99 when it is not.
                CommandEdge.Parameters.AddWithValue("@Processed", IIf(TriggerID.Length > 0, 0, 99))
                CommandEdge.Parameters.AddWithValue("@Mime", EML.GetMime)
                CommandEdge.ExecuteNonQuery()
                PostData = "OK"
                ConnEdge.Close()
            Catch
                PostData = "Error:" & Err.Description & " From PostData"
            End Try
            Exit Function
        End If

        Try
            Conn = New System.Data.SqlClient.SqlConnection(DBConnectionString)
            Conn.Open()
            Command = New SqlClient.SqlCommand(SQL, Conn)
            Command.Parameters.AddWithValue("@AccountID", AccountID)
            Command.Parameters.AddWithValue("@Source", S)
            Command.Parameters.AddWithValue("@UID", UID)
            Command.Parameters.AddWithValue("@DateAdded", Now)
            Command.Parameters.AddWithValue("@MessageDate", EML.LocalDate)
            Command.Parameters.AddWithValue("@ValidateActionID", "")
            Command.Parameters.AddWithValue("@ValidateInputFieldsXML", "")
            Command.Parameters.AddWithValue("@ValidateExpires", DateAdd("yyyy", 10, Now.Date))
            Command.Parameters.AddWithValue("@Processed", IIf(TriggerID.Length > 0, 0, 99))
            Command.Parameters.AddWithValue("@Mime", EML.GetMime)
            Command.ExecuteNonQuery()
            PostData = "OK"
            Conn.Close()
        Catch
            PostData = "Error:" & Err.Description & " From PostData"
        End Try
    End Function


#Region "Get - Post data"

    ''' <summary>
    ''' Uses the caller's OrganizationID, so only that organization's accounts are listed, and the
    ''' True argument asks MetaGetAccountsXML to include triggers.
    ''' </summary>
    <WebMethod(Description:="Gets the full Email2DB Accounts and Triggers XML for the given user.")> _
    Public Function GetAccountsXML(ByVal UserName As String, ByVal Password As String) As String
        Try
            If Not InitSettings(False) Then
                Return "Error:Could not init"
            End If

            'Find the user to see which Organization they belong to
            Dim U As clsUser = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Run the SQL statement and return the XML
            Return MetaGetAccountsXML(U.OrganizationID, True)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Identical to GetAccountsXML except that False is passed, so the account XML comes back
    ''' without triggers.
    ''' </summary>
    <WebMethod(Description:="Gets the Email2DB Accounts XML for the given user.")> _
    Public Function GetAccountsXMLWithoutTriggers(ByVal UserName As String, ByVal Password As String) As String
        Try
            If Not InitSettings(False) Then
                Return "Error:Could not init"
            End If

            'Find the user to see which Organization they belong to
            Dim U As clsUser = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Run the SQL statement and return the XML
            Return MetaGetAccountsXML(U.OrganizationID, False)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Checks that the account exists and belongs to the caller's organization before wrapping
    ''' MetaGetTriggersXML's output in a Triggers section.
    ''' </summary>
    <WebMethod(Description:="Gets The Email2DB Triggers XML for the given AccountID.")> _
    Public Function GetTriggersXML(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String) As String
        Try
            Dim U As clsUser
            Dim XML As New clsXML

            If Not InitSettings(False) Then
                Return "Error:Could not init"
            End If


            U = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Check that the account belongs to the user's organization
            Dim Account As clsAccount = MetaGetAccount(AccountID)
            If Account Is Nothing Then Return "Error:Account does not exist"
            If Account.OrganizationID <> U.OrganizationID Then Return "Error:Account not assigned to user"

            'Get the XML for the record
            XML.XMLSectionStart("Triggers")
            XML.AppendXML(MetaGetTriggersXML(AccountID), "")
            XML.XMLSectionEnd("Triggers")
            Return XML.GetXML

        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Lists only the users of the authenticated caller's organization.
    ''' </summary>
    <WebMethod(Description:="Gets all Email2DB users for the given user.")> _
    Public Function GetUsersXML(ByVal UserName As String, ByVal Password As String) As String
        Try
            Dim U As clsUser

            If Not InitSettings(False) Then
                Return "Error:Could not init"
            End If

            'Check the user's credentials
            U = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Run the SQL statement
            Return MetaGetUsersXML(U.OrganizationID)
        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Passes the whole user object to MetaGetFoldersXML. On an exception this method sets
    ''' LastError and returns Nothing instead of an "Error:" string, so callers must test for a
    ''' missing result.
    ''' </summary>
    <WebMethod(Description:="Returns the Email2DB Message Store Folders XML for the given user.")> _
    Public Function GetFoldersXML(ByVal UserName As String, ByVal Password As String) As String
        Try
            Dim U As clsUser

            If Not InitSettings(False) Then
                Return "Error:Could not init"
            End If

            'Check the user's credentials
            U = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Run the SQL statement
            Return MetaGetFoldersXML(U)
        Catch
            LastError = Err.Description
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lets admin users query any organization by name. The counts come from the server page
    ''' getmonthsummaryfororganization.xml through GetFromServer, and the In, Out and Bytes values
    ''' are returned as three "Name:value" lines, such as "In:12", "Out:3" and "Bytes:4096", each
    ''' followed by CRLF.
    ''' </summary>
    <WebMethod(Description:="Returns the number of messages processed & bytes for the given Organization for the month of the give date.")> _
    Public Function GetOrganizationUsageForMonth(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String, ByVal DateInMonth As String) As String
        Dim U As clsUser
        Dim Org As clsUserOrganization
        Try

            If Not InitSettings(False) Then Return "Error:Could not init"

            'Check the user's credentials
            U = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Must be an Admin user
            If Not U.Admin Then Return "Error:Access Denied"

            Org = MetaGetOrganizationByName(OrganizationName)
            If Org Is Nothing Then Return "Error: Organization Does Not Exist"

            'Get the correct date for the month
            If DateInMonth.Length = 0 Then DateInMonth = Format(Now.Date, "yyyy-MM-dd")
            ' A value that IsDate rejects ends the call. An accepted one, including the current
            ' date filled in when the argument was empty, is reformatted as yyyy-MM-dd for the
            ' todate parameter.
            If IsDate(DateInMonth) = False Then Return "Error: No date"

            'Get the fresh XML
            Dim H As New clsXML
            ' The caller's credentials are forwarded with the request, and the organization is
            ' identified to the server by ID rather than by name.
            H.XML = GetFromServer("getmonthsummaryfororganization.xml", UserName, Password, "organizationid=" & Org.ID & "&todate=" & Format(DateValue(DateInMonth), "yyyy-MM-dd"))

            'Extract the results
            Dim Bytes As Long
            Dim Input As Long
            Dim Output As Long
            H.Extract(Input, "In", False, False)
            H.Extract(Output, "Out", False, False)
            H.Extract(Bytes, "Bytes", False, False)
            Dim XML As String = "In:" & Input.ToString & vbCrLf _
                              & "Out:" & Output.ToString & vbCrLf _
                              & "Bytes:" & Bytes.ToString & vbCrLf

            Return XML
        Catch
            LastError = Err.Description
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Admin only. Combines the organization record with counts from both databases: message count,
    ''' total size and newest processed date from the message store, and account and user counts
    ''' from the metadata.
    ''' </summary>
    <WebMethod(Description:="Returns the Organization XML for any Organization name.")> _
    Public Function GetOrganizationXML(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String) As String
        Dim U As clsUser
        Dim Org As clsUserOrganization
        Try

            If Not InitSettings(False) Then
                Return "Error:Could not init"
            End If


            'Check the user's credentials
            U = MetaGetUser(UserName, Password)
            If U Is Nothing Then Return "Error:Access Denied"

            'Must be an Admin user
            If Not U.Admin Then Return "Error:Access Denied"

            'Get the organization
            Org = MetaGetOrganizationByName(OrganizationName)
            If Org Is Nothing Then Return "Error: Organization Does Not Exist"

            'Get the message count for the Organization
            Dim SQL As String = ""
            ' SQLite sums MessageSize directly, while SQL Server casts each size to bigint so the
            ' total is computed as bigint rather than in a narrower integer type.
            If DBServerType = 99 Then
                SQL = "SELECT Count(*),Sum(MessageSize) FROM MessageStore WHERE OrganizationID='" & Org.ID & "'"
            Else
                SQL = "SELECT Count(*),Sum(CAST(MessageSize AS bigint)) FROM MessageStore WHERE OrganizationID='" & Org.ID & "'"
            End If
            Dim DR As DataRow = GetMessageStoreDataRow(SQL)
            Dim TotalMessagesSize As Long = 0
            Dim TotalMessagesCount As Long = 0
            ' SUM over no rows yields NULL, which IsNull maps to 0, so an organization without
            ' messages reports 0 messages and 0 bytes.
            If DR IsNot Nothing Then
                TotalMessagesCount = IIf(DR.IsNull(0), 0, DR(0))
                TotalMessagesSize = IIf(DR.IsNull(1), 0, DR(1))
            End If

            'Get the latest date
            If DBServerType = 99 Then
                ' Both dialects take the single newest ProcessedDate: LIMIT 1 for SQLite and TOP 1
                ' for SQL Server.
                SQL = "SELECT ProcessedDate FROM MessageStore WHERE OrganizationID='" & Org.ID & "' ORDER BY ProcessedDate DESC LIMIT 1"
            Else
                SQL = "SELECT TOP 1 ProcessedDate FROM MessageStore WHERE OrganizationID='" & Org.ID & "' ORDER BY ProcessedDate DESC"
            End If
            DR = GetMessageStoreDataRow(SQL)
            Dim LastProcessedDate As Date
            If DR IsNot Nothing Then
                ' A NULL date becomes the DateSerial fallback, while a missing row leaves the Date
                ' variable at its default value, so the two cases produce different dates.
                LastProcessedDate = IIf(DR.IsNull(0), DateSerial(1900, 1, 1), DR(0))
            End If

            'Get the total number of accounts iin the organization
            Dim AccountCount As Integer = 0
            DR = GetMetaDataRow("SELECT COUNT(*) FROM Accounts WHERE OrganizationID='" & Org.ID & "'")
            If DR IsNot Nothing Then AccountCount = IIf(DR.IsNull(0), 0, DR(0))

            'Get the total number of users in the organization
            Dim UserCount As Integer = 0
            DR = GetMetaDataRow("SELECT COUNT(*) FROM Users WHERE OrganizationID='" & Org.ID & "'")
            If DR IsNot Nothing Then UserCount = IIf(DR.IsNull(0), 0, DR(0))

            'Create the XML string
            Dim X As New clsXML
            ' The order of these calls sets the element order of the returned Organization XML,
            ' with the computed totals after the stored organization fields.
            X.XMLSectionStart("Organization")
            X.Append(Org.ID, "ID")
            X.Append(Org.Name, "Name")
            X.Append(Org.EmailAddress, "EmailAddress")
            X.Append(Org.CreatedOn, "CreatedOn")
            X.Append(Org.MaxClients, "MaxClients")
            X.Append(Org.MaxMessagesMonth, "MaxMessagesMonth")
            X.Append(Org.Evaluation, "Evaluation")
            X.Append(Org.EvaluationExpires, "EvaluationExpires")
            X.Append(Org.Enabled, "Enabled")
            X.Append(Org.Domain, "Domain")
            X.Append(Org.AzureContainer, "AzureContainer")
            X.Append(Org.UTCOffsetMins, "UTCOffsetMins")
            X.Append(AccountCount, "TotalAccounts")
            X.Append(UserCount, "TotalUsers")
            X.Append(TotalMessagesCount, "TotalMessages")
            X.Append(TotalMessagesSize, "TotalStorage")
            X.Append(LastProcessedDate, "LastProcessedDate")
            X.XMLSectionEnd("Organization")

            Return X.GetXML
        Catch
            LastError = Err.Description
            Return Nothing
        End Try
    End Function

#End Region

#Region "Messages"

    ''' <summary>
    ''' Looks up a message by account, source and UID and returns its RecordNo as text, or "0" when
    ''' no row matches, so "0" means the message is new. Quotes in the three values are doubled
    ''' before they are placed in the SQL.
    ''' </summary>
    <WebMethod(Description:="Returns the Record number of the specified message id in the Message Store. Returns zero if no message.")> _
    Public Function IsNewMessage(ByVal AccountID As String, ByVal UID As String, ByVal Source As String) As String
        Try
            If InitSettings(False) = False Then Return "Error:Cound not init"

            Dim DR As DataRow = GetMessageStoreDataRow("SELECT RecordNo FROM MessageStore WHERE (AccountID = '" & Replace(AccountID, "'", "''") & "') AND (Source = '" & Replace(Source, "'", "''") & "') AND (UID = '" & Replace(UID, "'", "''") & "')")
            If DR Is Nothing Then Return "0"
            Return DR!RecordNo.ToString

        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

#End Region

#Region "Server Functions"

    ''' <summary>
    ''' Sends XML as a form field named XML to a server page. It returns "OK" when the response
    ''' contains "&lt;result&gt;OK&lt;/result&gt;", and the raw response text otherwise.
    ''' UpdateOrganization tests for exactly "OK" to decide whether to continue.
    ''' </summary>
    <WebMethod(Description:="Posts XML data to the Email2DB Server.")> _
    Public Function PostToServer(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String, ByVal XML As String) As String
        Try
            If Not InitSettings(False) Then Return "Error: Could Not Init Settings " & LastError
            ' Credentials go into the query string: a page without "?" gets "?username=", and one
            ' with "?" gets "&username=". For example, "postuser.xml" with user "a b" and
            ' QueryString "userid=7" becomes "postuser.xml?username=a+b&password=...&userid=7".
            ' The final "&" is added even when QueryString is empty.
            If InStr(1, PageName, "?") = 0 Then
                PageName &= "?username=" & UrlEncode(UserName) & "&password=" & UrlEncode(Password)
            Else
                PageName &= "&username=" & UrlEncode(UserName) & "&password=" & UrlEncode(Password)
            End If
            PageName &= "&" & QueryString

            'Ensure the url ends properly
            If Right(Email2DBURL, 1) <> "/" Then Email2DBURL &= "/"

            ' ServerCertificateValidationCallback is a static setting, so assigning it affects
            ' every later HTTPS request in the process, not only this one.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf RemoteCertificateValidationCallback)
            ' URL encoding leaves the body pure ASCII, so the ASCII conversion loses nothing and
            ' ContentLength equals the byte count sent.
            XML = "XML=" & UrlEncode(XML)
            ' Email2DBURL was given a trailing slash just above, and because it is not a local
            ' variable that change remains for later calls.
            Dim W As HttpWebRequest = WebRequest.Create(Email2DBURL & PageName)
            Dim byte1 As Byte() = System.Text.Encoding.ASCII.GetBytes(XML)
            W.Method = "POST"
            W.KeepAlive = False
            W.ContentType = "application/x-www-form-urlencoded"
            W.ContentLength = byte1.Length
            Dim requestStream As Stream = W.GetRequestStream()
            requestStream.ReadTimeout = 1000
            requestStream.Write(byte1, 0, byte1.Length)
            requestStream.Close()

            Dim myWebResponse As WebResponse = W.GetResponse()
            Dim myStreamReader As New StreamReader(myWebResponse.GetResponseStream())
            Dim s As String = myStreamReader.ReadToEnd
            myStreamReader.Close()
            myWebResponse.Close()
            ' Any response containing the OK marker collapses to "OK". Other text, including error
            ' XML from the server, is passed back unchanged.
            If InStr(1, s, "<result>OK</result>") > 0 Then s = "OK"
            Return s

        Catch
            Return "Error:" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Issues a GET with the same credential query string as PostToServer and returns the response
    ''' body untouched. DeleteUser, DeleteOrganization and GetOrganizationUsageForMonth return or
    ''' parse whatever it gives.
    ''' </summary>
    <WebMethod(Description:="Gets data from the Email2DB Server.")> _
    Public Function GetFromServer(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String) As String
        Dim myStream As Stream
        Dim myStreamReader As StreamReader
        Dim myWebRequest As HttpWebRequest
        Dim S As String

        Try
            If Not InitSettings(False) Then Return "Error: Could Not Init Settings " & LastError
            If InStr(1, PageName, "?") = 0 Then
                PageName &= "?username=" & UrlEncode(UserName) & "&password=" & UrlEncode(Password)
            Else
                PageName &= "&username=" & UrlEncode(UserName) & "&password=" & UrlEncode(Password)
            End If
            PageName &= "&" & QueryString

            'Ensure the url ends properly
            If Right(Email2DBURL, 1) <> "/" Then Email2DBURL &= "/"

            ' Change SSL validation dynamically
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf RemoteCertificateValidationCallback)

            ' Create Default WebRequest assigned to the 'WebRequest' class.
            myWebRequest = WebRequest.Create(Email2DBURL & PageName)
            myWebRequest.KeepAlive = False

            ' Send the http request to the web server
            myStream = myWebRequest.GetResponse.GetResponseStream
            ' Reads of the response time out after 1000 milliseconds.
            myStream.ReadTimeout = 1000
            'Store the server response in a string
            myStreamReader = New System.IO.StreamReader(myStream)
            S = myStreamReader.ReadToEnd
            myStreamReader.Close()
            'During the process, this code closes the http request and response.
            myStream.Close()

            Return S

        Catch
            Return "Error:" & Err.Description
        End Try

    End Function
#End Region

#Region "User & Trigger Updates"

    ''' <summary>
    ''' Admin only. Creates the organization when its name is new and updates it otherwise, then
    ''' creates or updates its default user. Both records go to the server as XML, and the user is
    ''' posted only after the organization post returns "OK".
    ''' </summary>
    <WebMethod(Description:="Creates or updates an Email2DB Organization with initial user.")> _
    Public Function UpdateOrganization(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String,
                                       ByVal EmailAddress As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String,
                                       ByVal TrialAccount As String, ByVal DefaultUserName As String, ByVal DefaultUserPassword As String,
                                       ByVal DefaultUserFullName As String, ByVal UTCOffsetMins As String) As String
        Try

            If Not InitSettings(False) Then Return "Error: Could not init Settings " & LastError & " From UpdateOrganization"

            Dim Org As clsUserOrganization
            Dim NewUser As New clsUser

            'Check the parameters
            If MyUserName.Length = 0 Then Return "Error:You must specify your username"
            If DefaultUserName.Length = 0 Then Return "Error:No username"
            If OrganizationName.Length = 0 Then Return "Error:You must specify the organization name"
            If DefaultUserName.Length = 0 Then Return "Error:You must specify the default username"
            If EmailAddress.Length = 0 Then Return "Error:You must specify the organization email address"

            'Check the credentials of the MyUserName
            Dim MyUser As clsUser = MetaGetUser(MyUserName, MyPassword)
            If MyUser Is Nothing Then Return "Error:Access Denied"

            'Must be an admin user to add users
            If MyUser.Admin = False Then Return "Error:Access Denied"

            Dim U As clsUser
            'Get the organization if it already exists
            Org = MetaGetOrganizationByName(OrganizationName)
            ' An empty ID from MetaGetUserByUserName means the name is free. A taken name is
            ' refused for a new organization and, for an existing one, allowed only when that user
            ' already belongs to it.
            Dim NewUserID As String = MetaGetUserByUserName(DefaultUserName)
            'Username must be unique
            If Org Is Nothing And NewUserID.Length > 0 Then Return "Error: Username must be unique"

            'Check that the username is only used in the current Organization
            If Org IsNot Nothing And NewUserID.Length > 0 Then
                'Determine if the user belongs to the organization already
                NewUser = MetaGetUserForUsername(DefaultUserName)
                If NewUser IsNot Nothing Then
                    If NewUser.OrganizationID <> Org.ID Then Return "Error: Existing user with the same name exists in a different Organization"
                End If
            End If

            Dim TargetOrg As clsUserOrganization
            If Org IsNot Nothing Then
                'Update the Organization object
                TargetOrg = Org
                With TargetOrg
                    ' On update, only positive numbers replace stored values, so "0", blank or
                    ' non-numeric input leaves them unchanged. A zero or negative UTC offset
                    ' therefore cannot be set here on an existing organization.
                    If Val(MaxUsers) > 0 Then .MaxClients = Val(MaxUsers)
                    If Val(MaxMessagesPerMonth) > 0 Then .MaxMessagesMonth = Val(MaxMessagesPerMonth)
                    If Val(UTCOffsetMins) > 0 Then .UTCOffsetMins = Val(UTCOffsetMins)
                    If Len(EmailAddress) > 0 Then .EmailAddress = EmailAddress
                End With
            Else
                'Create the Organization object
                TargetOrg = New clsUserOrganization
                With TargetOrg
                    .CreatedOn = Now.Date
                    .Name = OrganizationName
                    ' A new organization takes the values as given, with Val turning blank or
                    ' non-numeric text into 0, and MaxMessagesDay starts at 0.
                    .MaxClients = Val(MaxUsers)
                    .MaxMessagesDay = 0
                    .MaxMessagesMonth = Val(MaxMessagesPerMonth)
                    .UTCOffsetMins = Val(UTCOffsetMins)
                    .EmailAddress = EmailAddress
                End With
            End If

            'Setup the Organization Evaluation account
            Select Case TrialAccount.ToLower.Trim
                ' "y", "yes", "true" or "1", in any case and with surrounding spaces, turn
                ' evaluation on. A new organization also gets an expiry 30 days from today, while
                ' an existing one keeps its expiry. Any other value turns evaluation off.
                Case "y", "yes", "true", "1"
                    If Org Is Nothing Then 'If an existing organization, then do not change the trial expiration date
                        TargetOrg.Evaluation = True
                        TargetOrg.EvaluationExpires = Now.Date : TargetOrg.EvaluationExpires = TargetOrg.EvaluationExpires.AddDays(30) 'Give 30 day evaluation period
                    Else
                        TargetOrg.Evaluation = True
                    End If
                Case Else
                    TargetOrg.Evaluation = False
            End Select

            'Create the default User object
            U = New clsUser
            ' An existing user keeps its ID and its LoggedInOnce state unless a new password is
            ' supplied, which resets LoggedInOnce to 0. A blank full name or password falls back
            ' to the stored one, and the full name finally falls back to the organization name.
            If NewUserID.Length > 0 Then 'Existing user so keep existing password & login status
                U.ID = NewUserID
                U.LoggedInOnce = NewUser.LoggedInOnce
                If DefaultUserPassword.Length > 0 Then U.LoggedInOnce = 0 'If a new password, then they must change it next time
                If DefaultUserFullName.Length = 0 And NewUser.Fullname.Length > 0 Then DefaultUserFullName = NewUser.Fullname
                If DefaultUserPassword.Length = 0 And NewUser.Password.Length > 0 Then DefaultUserPassword = NewUser.Password
                If DefaultUserFullName.Length = 0 Then DefaultUserFullName = OrganizationName
            End If

            U.OrganizationID = TargetOrg.ID
            U.UserName = DefaultUserName
            ' The stored password is reused when the user exists and the password equals it, which
            ' is the case when no new password was given. Otherwise the given password is hashed
            ' with MD5Hash as Base64.
            U.Password = IIf(NewUserID.Length > 0 And DefaultUserPassword = NewUser.Password, NewUser.Password, MD5Hash(DefaultUserPassword, "Base64"))
            U.Fullname = DefaultUserFullName
            U.AllowPOP3Imap = True
            ' The default user is made an organization admin with POP3/IMAP access, whether it is
            ' new or existing.
            U.OrganizationAdmin = True

            'Update the Organization & Default User records
            Dim Result As String = PostToServer("postorganization.xml", MyUserName, MyPassword, "organizationid=" & TargetOrg.ID, TargetOrg.XML)

            ' If the organization post returns anything other than "OK", that response is returned
            ' and the user record is not sent.
            If Result = "OK" Then
                Result = PostToServer("postuser.xml", MyUserName, MyPassword, "userid=" & U.ID, U.XML)
            End If
            Return Result

        Catch
            Return "Error:" & Err.Description & " From UpdateOrganization"
        End Try
    End Function

    ''' <summary>
    ''' Admin only. Sets or clears an organization's evaluation flag, optionally raises its limits,
    ''' then posts the organization XML to the server.
    ''' </summary>
    <WebMethod(Description:="Updates the trial account status for a given Email2DB Organization name.")> _
    Public Function UpdateOrganizationTrialAccount(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String,
                                                   ByVal TrialAccount As String, ByVal TrialExpires As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String) As String
        Try

            If Not InitSettings(False) Then Return "Error: Could not init Settings " & LastError & " From UpdateOrganizationTrialAccount"
            Dim Org As clsUserOrganization
            Dim MyUser As clsUser
            Dim XMLResult As String
            Dim TrialExpiresDate As Date = Now.Date.AddDays(30)

            'Check the parameters
            If MyUserName.Length = 0 Then Return "Error:You must specify your username"
            If OrganizationName.Length = 0 Then Return "Error:You must specify the organization name"

            'Check the credentials of the MyUserName
            MyUser = MetaGetUser(MyUserName, MyPassword)
            If MyUser Is Nothing Then Return "Error:Access Denied"

            'Must be an admin user to update organizations
            If MyUser.Admin = False Then Return "Error:Access Denied"

            'Get the organization
            Org = MetaGetOrganizationByName(OrganizationName)
            If Org Is Nothing Then Return "Error: Organization Does Not Exist"

            'Setup the Organization Evaluation account
            Select Case TrialAccount.ToLower
                ' The flag is lowercased but not trimmed, so " yes" with a leading space counts as
                ' off. When the flag is on, an expiry that IsDate accepts is used, and otherwise
                ' the default of 30 days from today.
                Case "y", "yes", "true", "1"
                    If IsDate(TrialExpires) Then TrialExpiresDate = DateValue(TrialExpires)
                    Org.Evaluation = True
                    Org.EvaluationExpires = TrialExpiresDate
                Case Else
                    Org.Evaluation = False
            End Select

            ' As in UpdateOrganization, only positive numeric limits replace the stored ones.
            If Val(MaxUsers) > 0 Then Org.MaxClients = Val(MaxUsers)
            If Val(MaxMessagesPerMonth) > 0 Then Org.MaxMessagesMonth = Val(MaxMessagesPerMonth)

            'Update the Organization XML
            XMLResult = PostToServer("postorganization.xml", MyUserName, MyPassword, "organizationid=" & Org.ID, Org.XML)

            Return XMLResult
        Catch
            Return "Error:" & Err.Description & " From UpdateOrganizationTrialAccount"
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's organization: the user is looked up by name in that organization's
    ''' user list and is created there when missing, then the user XML is posted to the server.
    ''' </summary>
    <WebMethod(Description:="Adds or updates an Email2DB User.")> _
    Public Function UpdateUser(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String, ByVal FullName As String, ByVal Password As String, ByVal Administrator As String, ByVal EmailAddresses As String) As String
        Try
            If Not InitSettings(False) Then Return "Error: Could not init Settings " & LastError

            Dim U As clsUser
            Dim MyUser As clsUser
            Dim COLMyUser As New COLUsers
            'Check the parameters

            If MyUserName.Length = 0 Then Return "Error:You must specify your username"
            If UserName.Length = 0 Then Return "Error:No username"

            MyUser = MetaGetUser(MyUserName, MyPassword)
            If MyUser Is Nothing Then Return "Error:Access Denied"

            COLMyUser.XML = MetaGetUsersXML(MyUser.OrganizationID)

            U = COLMyUser.UserFromUserName(UserName)
            If U Is Nothing Then
                ' A new user gets its trimmed name and POP3/IMAP access. An existing user keeps
                ' its stored values except for the fields set below.
                U = New clsUser
                U.UserName = UserName.Trim
                U.AllowPOP3Imap = True
                COLMyUser.Add(U)
            End If
            U.Fullname = FullName
            ' The password changes only when a non-blank value is given, and it is trimmed before
            ' hashing. A blank password leaves the stored hash in place.
            If Password.Trim.Length > 0 Then U.Password = MD5Hash(Password.Trim, "Base64")
            U.OrganizationID = MyUser.OrganizationID
            ' Administrator is a String, so assigning True or False stores "True" or "False",
            ' which converts back to Boolean when assigned to OrganizationAdmin below. For
            ' example, "Y" becomes "True", then True.
            Select Case Administrator.ToLower.Trim
                Case "y", "yes", "true", "1" : Administrator = True
                Case Else : Administrator = False
            End Select

            U.OrganizationAdmin = Administrator
            U.Email = EmailAddresses
            Return PostToServer("postuser.xml", MyUserName, MyPassword, "userid=" & U.ID, U.XML)

        Catch
            Return "Error: " & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Admin only, and the target must exist in the admin's own organization. The delete is a GET
    ''' to deleteuser.xml with the user's ID, and the server's response is returned as is.
    ''' </summary>
    <WebMethod(Description:="Deletes an Email2DB User.")> _
    Public Function DeleteUser(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String) As String
        Try
            If Not InitSettings(False) Then Return "Error: Could not init Settings " & LastError

            Dim U As clsUser
            Dim MyUser As clsUser
            Dim COLMyUser As New COLUsers
            'Check the parameters

            If MyUserName.Length = 0 Then Return "Error:You must specify your username"
            If UserName.Length = 0 Then Return "Error:No username"

            MyUser = MetaGetUser(MyUserName, MyPassword)
            If MyUser Is Nothing Then Return "Error:Access Denied"
            If MyUser.Admin = False Then Return "Error:Must be an Admin user to delete"

            COLMyUser.XML = MetaGetUsersXML(MyUser.OrganizationID)

            U = COLMyUser.UserFromUserName(UserName)
            If U Is Nothing Then
                Return "Error:Specified username does not exist"
            End If
            Dim Result As String = GetFromServer("deleteuser.xml", MyUserName, MyPassword, "userid=" & U.ID)
            Return Result

        Catch
            Return "Error: " & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Admin only. The organization name is resolved to its ID, with an empty ID meaning it does
    ''' not exist, and the deletion is requested from deleteorganization.xml with that ID.
    ''' </summary>
    <WebMethod(Description:="Deletes an Email2DB Organization.")> _
    Public Function DeleteOrganization(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String) As String
        Try
            If Not InitSettings(False) Then Return "Error: Could not init Settings " & LastError

            'Check the parameters

            If MyUserName.Length = 0 Then Return "Error:You must specify your username"
            If OrganizationName.Length = 0 Then Return "Error:No OrganizationName"

            Dim MyUser As clsUser = MetaGetUser(MyUserName, MyPassword)
            If MyUser Is Nothing Then Return "Error:Access Denied"
            If MyUser.Admin = False Then Return "Error:Must be Admin user to delete"

            Dim Org As String = MetaGetOrganizationIDByName(OrganizationName)
            If Org.Length = 0 Then Return "Error: Organization " & OrganizationName & " does not exist"

            Dim Result As String = GetFromServer("deleteorganization.xml", MyUserName, MyPassword, "organizationid=" & Org)

            Return Result

        Catch
            Return "Error: " & Err.Description
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Installed process-wide by PostToServer and GetFromServer. The server certificate is judged
    ''' solely from sslPolicyErrors, without examining the certificate or chain arguments.
    ''' </summary>
    Public Function RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accept only certificates that validate without errors.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
End Class
