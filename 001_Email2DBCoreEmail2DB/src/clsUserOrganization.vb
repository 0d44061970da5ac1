' Holds one organization's stored settings and limits, and derives per-organization values from
' them: folders under Core.DDFPath, a letters-and-digits hosted name, a storage container name, a
' fallback email address and the domain to use. Account and user counts and lists come from
' scanning Core.Accounts and Core.Users for entries whose OrganizationID equals ID. Name=value
' constants are kept as one tab-separated string and parsed on demand into 1-based arrays by
' SplitConstants, with intConstantNumber = -1 meaning "not parsed yet". The constructor and the
' XML setter both set that marker, so the next constant lookup re-parses the string. The XML
' property writes and reads the stored fields through clsXML.
Option Strict Off
Option Explicit On

Public Class clsUserOrganization

    ''' <summary>
    ''' Matched against OrganizationID on accounts and users, and lowercased into the Azure
    ''' container name.
    ''' </summary>
    Public ID As String 'unique number

    Public Name As String
    Public EmailAddress As String 'admin email addrss
    Public CreatedOn As Date

    Public Enabled As Boolean

    'limits on ny records we hold in each table
    Public MaxClients As Short
    Public MaxMessagesDay As Integer
    Public MaxMessagesMonth As Integer

    Public ClassName As String

    'the actual evaluation date is stored in a constant. These stored here are for information only
    Public Evaluation As Boolean
    Public EvaluationExpires As Date
    ''' <summary>
    ''' True only when Evaluation is set and today is strictly after EvaluationExpires, so an
    ''' organization expiring today is still valid for the rest of that day.
    ''' </summary>
    Public ReadOnly Property EvaluationExpired() As Boolean
        Get
            On Error Resume Next

            EvaluationExpired = False
            If Evaluation Then
                If Today > EvaluationExpires Then
                    EvaluationExpired = True
                End If
            End If

        End Get
    End Property
    Public Domain As String 'overide domain name (overide settings in global settings)
    Public Constants As String
    Private strTempPath As String
    Private TempPathInited As Boolean
    ''' <summary>
    ''' Builds DDFPath plus the sanitized Name, creates that folder, then creates its Temp
    ''' subfolder. The result is cached by TempPathInited, so a later change to Name does not move
    ''' it.
    ''' </summary>
    Public ReadOnly Property TempPath() As String
        Get
            On Error Resume Next

            If TempPathInited = False Then
                strTempPath = Core.DDFPath & Core.PrepareFileName(Name, "", False)
                Core.CheckDir(strTempPath)
                strTempPath = strTempPath & "\Temp\"
                Core.CheckDir(strTempPath)
                TempPathInited = True
            End If
            TempPath = strTempPath
        End Get
    End Property
    Private strDocumentRoot As String
    ''' <summary>
    ''' Cached while non-empty, ends with a backslash, and shares the base folder that TempPath
    ''' builds on.
    ''' </summary>
    Public ReadOnly Property DocumentRoot() As String
        Get
            On Error Resume Next

            If Len(strDocumentRoot) = 0 Then
                strDocumentRoot = Core.DDFPath & Core.PrepareFileName(Name, "", False) & "\"
                Core.CheckDir(strDocumentRoot)
            End If

            DocumentRoot = strDocumentRoot
        End Get
    End Property

    ''' <summary>
    ''' Counts matching accounts starting from the default 0. Under Resume Next an error on one item
    ''' does not stop the count.
    ''' </summary>
    Public ReadOnly Property NumAccounts() As Short
        Get
            On Error Resume Next

            Dim objAccount As clsAccount

            For Each objAccount In Core.Accounts
                If objAccount.OrganizationID = ID Then NumAccounts = NumAccounts + 1
            Next
        End Get
    End Property
    ''' <summary>
    ''' Each matching account name is followed by a newline, the last one included. No matches give
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property AccountsList() As String
        Get
            AccountsList = ""
            On Error Resume Next
            Dim objAccount As clsAccount

            For Each objAccount In Core.Accounts
                If objAccount.OrganizationID = ID Then AccountsList = AccountsList & objAccount.Name & vbNewLine

            Next
        End Get
    End Property
    Public ReadOnly Property NumUsers() As Short
        Get
            On Error Resume Next

            Dim objUser As clsUser

            For Each objUser In Core.Users
                If objUser.OrganizationID = ID Then NumUsers = NumUsers + 1
            Next
        End Get
    End Property

    'returns number of string constants held by this organization
    Private intConstantNumber As Short
    ''' <summary>
    ''' Triggers the lazy parse on first use, so the count reflects Constants as it was when it was
    ''' last parsed.
    ''' </summary>
    Public ReadOnly Property NumConstants() As Short
        Get
            On Error Resume Next

            'If uninitialised then split the string
            If intConstantNumber = -1 Then SplitConstants()

            NumConstants = intConstantNumber
        End Get
    End Property

    'Returns the ConstantName text at the given position in this user's MyConstants string
    'The constant name at the given position, as listed by AllFieldsList
    Public ReadOnly Property Item(ConstantNumber As Short) As String
        Get
            Return ConstantName(ConstantNumber)
        End Get
    End Property

    ''' <summary>
    ''' Valid positions are 1 to NumConstants. Anything else gives vbNullString. For example, with
    ''' Constants "a=1&lt;tab&gt;b=2", position 2 gives "b" and position 0 gives nothing.
    ''' </summary>
    Public ReadOnly Property ConstantName(ConstantNumber As Short) As String
        Get
            On Error Resume Next

            'If uninitialised then split the string
            If intConstantNumber = -1 Then SplitConstants()

            ConstantName = vbNullString
            If ConstantNumber > 0 And ConstantNumber <= NumConstants Then ConstantName = strConstantNames(ConstantNumber)

        End Get
    End Property

    'Returns the ConstantValue text given the Constantname or ConstantNumber
    Public ReadOnly Property ConstantValue(ConstantNameOrNumber As String) As String
        Get
            On Error Resume Next


            Dim intItem As Short

            'If uninitialised then split the string
            If intConstantNumber = -1 Then SplitConstants()

            ConstantValue = vbNullString

            ' Any numeric text is treated as a position, so a constant whose name looks like a
            ' number cannot be found by name. For example, "2" returns the second value.
            If IsNumeric(ConstantNameOrNumber) Then
                intItem = Val(ConstantNameOrNumber)
                If intItem > 0 And intItem <= NumConstants Then ConstantValue = strConstantValues(intItem)
            Else
                ' Name lookup trims the name and ignores case. ConstantIndex returns 0 when there
                ' is no match, which leaves the result empty.
                intItem = ConstantIndex(ConstantNameOrNumber)
                If intItem > 0 Then ConstantValue = strConstantValues(intItem)
            End If

        End Get
    End Property

    'Parses and splits the constantname and constantvalues
    Private strConstantNames() As String
    ''' <summary>
    ''' Slot 0 of both arrays is unused. Entries 1 to intConstantNumber line up by position.
    ''' </summary>
    Private strConstantValues() As String



    Private strHostedDomainName As String
    Public AzureContainer As String
    ''' <summary>
    ''' Only filled in when the Azure message store is enabled and no container is stored yet. Once
    ''' set, the value is kept in AzureContainer and saved in the XML. For example, ID "AB12" and
    ''' Name "Acme Ltd" give "ab12-acmeltd", cut to 63 characters.
    ''' </summary>
    Public ReadOnly Property GetAzureContainer() As String
        Get
            On Error Resume Next

            If Core.GlobalSettings.MessageStoreAzure Then
                If Len(AzureContainer) = 0 Then

                    Dim strTemp As String
                    strTemp = LCase(ID) & "-" & HostedDomainName
                    If Len(strTemp) > 63 Then strTemp = Mid(strTemp, 1, 63)
                    AzureContainer = strTemp

                End If
            End If

            GetAzureContainer = AzureContainer
        End Get
    End Property

    Public UTCOffsetMins As Short 'for future use

    Public NeedsBackup As Boolean
    ''' <summary>
    ''' Keeps only the ASCII digits and lowercase letters of the lowercased Name, dropping spaces,
    ''' punctuation and accented letters, then limits the result to 63 characters. For example,
    ''' "Acme Ltd." becomes "acmeltd". A name with none of these characters stays empty and is
    ''' rebuilt on every call.
    ''' </summary>
    Public ReadOnly Property HostedDomainName() As String
        Get
            Dim intPos As Short

            On Error Resume Next

            If Len(strHostedDomainName) = 0 Then

                Dim strTemp As String
                strTemp = LCase(Name)
                For intPos = 1 To Len(strTemp)
                    Dim strChar As String
                    strChar = Mid(strTemp, intPos, 1)
                    Dim intChar As Short
                    intChar = Asc(strChar)
                    Select Case intChar
                        Case 48 To 57
                            strHostedDomainName = strHostedDomainName & strChar
                        Case 97 To 122
                            strHostedDomainName = strHostedDomainName & strChar
                    End Select
                Next
                If Len(strHostedDomainName) > 63 Then strHostedDomainName = Mid(strHostedDomainName, 1, 63)

            End If
            HostedDomainName = strHostedDomainName
        End Get
    End Property
    'Returns the email address to use for this organisation, making sure it isn't an empty string

    Public ReadOnly Property DefaultEmailAddress() As String
        Get
            On Error Resume Next


            Dim strAddress As String
            strAddress = EmailAddress
            ' If no admin user exists, the member call fails. Resume Next then skips the
            ' assignment, and the address stays empty.
            If Len(strAddress) = 0 Then strAddress = GetAdminUser.EmailAddress(1)
            ' An empty address, or one without "@" (including the organization's own), falls back
            ' to the global admin address.
            If Len(strAddress) = 0 Or InStr(1, strAddress, "@") = 0 Then strAddress = Core.GlobalSettings.AdminEmail

            DefaultEmailAddress = strAddress

        End Get
    End Property


    Public Property XML() As String
        Get
            Try

                Dim objXML As New clsXML
                objXML.XMLSectionStart(ClassName)
                objXML.Append(ID, "ID")
                objXML.Append(Name, "Name")
                objXML.Append(EmailAddress, "EmailAddress")
                objXML.Append(CreatedOn, "CreatedOn")
                objXML.Append(MaxClients, "MaxClients")
                objXML.Append(MaxMessagesDay, "MaxMessagesDay")
                objXML.Append(MaxMessagesMonth, "MaxMessagesMonth")
                objXML.Append(Evaluation, "Evaluation")
                objXML.Append(EvaluationExpires, "EvaluationExpires")
                objXML.Append(Enabled, "Enabled")
                objXML.Append(Domain, "Domain")
                objXML.Append(AzureContainer, "AzureContainer")
                ' Constants is written with AppendPassword. This must stay paired with the True
                ' last argument on its Extract call in the setter.
                objXML.AppendPassword(Constants, "Constants")
                objXML.Append(UTCOffsetMins, "UTCOffsetMins")
                objXML.XMLSectionEnd(ClassName)
                XML = objXML.GetXML

            Catch
                Core.SystemError("clsOrganization.getXML", "")
                XML = ""
            End Try
        End Get
        Set(Value As String)
            Try

                Dim objXML As New clsXML
                objXML.XML = Value
                objXML.Extract(ID, "ID", False, False)
                objXML.Extract(Name, "Name", False, False)
                objXML.Extract(EmailAddress, "EmailAddress", False, False)
                objXML.Extract(CreatedOn, "CreatedOn", False, False)
                objXML.Extract(MaxClients, "MaxClients", False, False)
                objXML.Extract(MaxMessagesDay, "MaxMessagesDay", False, False)
                objXML.Extract(MaxMessagesMonth, "MaxMessagesMonth", False, False)
                objXML.Extract(Evaluation, "Evaluation", False, False)
                objXML.Extract(EvaluationExpires, "EvaluationExpires", False, False)
                objXML.Extract(Enabled, "Enabled", False, False)
                objXML.Extract(Domain, "Domain", False, False)
                objXML.Extract(AzureContainer, "AzureContainer", False, False)
                objXML.Extract(Constants, "Constants", False, True)
                objXML.Extract(UTCOffsetMins, "UTCOffsetMins", False, False)

                ' Marks the constants as unparsed, so the newly loaded Constants string is parsed
                ' on the next lookup.
                intConstantNumber = -1

            Catch
                Core.SystemError("clsOrganization.setXML", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 both when nothing matches and when the constants have not been parsed, so callers
    ''' parse first.
    ''' </summary>
    Private Function ConstantIndex(ConstantName As String) As Short
        On Error Resume Next

        Dim intItem As Short

        ConstantIndex = Nothing
        If intConstantNumber = -1 Then Exit Function

        ConstantName = LCase(Trim(ConstantName))
        For intItem = 1 To intConstantNumber
            If LCase(strConstantNames(intItem)) = ConstantName Then
                ConstantIndex = intItem
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Entries are separated by tabs and split at the first "=", with both sides trimmed. Entries
    ''' with no "=" or an empty name are skipped, and values may contain "=". For example, "a =
    ''' 1&lt;tab&gt;b=x=y&lt;tab&gt;=z&lt;tab&gt;c" gives names a and b with values "1" and "x=y".
    ''' An empty Constants leaves the count at 0.
    ''' </summary>
    Public Sub SplitConstants()

        On Error GoTo PROC_ERR

        'split into naked parameter arrays
        Dim strName As String
        Dim strValue As String

        intConstantNumber = 0

        Dim intPos As Short
        Dim strConstants() As String
        Dim varConstant As Short
        strConstants = Split(Constants, vbTab)

        For varConstant = 0 To UBound(strConstants)
            If Len(strConstants(varConstant)) > 0 Then

                intPos = InStr(1, strConstants(varConstant), "=")
                If intPos > 0 Then

                    strName = Trim(Mid(strConstants(varConstant), 1, intPos - 1))
                    strValue = Trim(Mid(strConstants(varConstant), intPos + 1))

                    If Len(strName) > 0 Then
                        intConstantNumber = intConstantNumber + 1
                        ReDim Preserve strConstantNames(intConstantNumber)
                        ReDim Preserve strConstantValues(intConstantNumber)
                        strConstantNames(intConstantNumber) = strName
                        strConstantValues(intConstantNumber) = strValue
                    End If

                End If
            End If
        Next

        Exit Sub

PROC_ERR:

        ' On an error, intConstantNumber keeps the number of entries parsed up to that point, and
        ' it is not reset to -1.
        Core.SystemError("SplitConstants", "")
    End Sub

    ''' <summary>
    ''' Returns the first user in Core.Users that belongs to this organization and has either the
    ''' OrganizationAdmin or the Admin flag, or Nothing if there is none. A global Admin only counts
    ''' when its OrganizationID matches.
    ''' </summary>
    Public Function GetAdminUser() As clsUser

        Dim objUser As clsUser
        Dim blnAdminRights As Boolean

        Try
            GetAdminUser = Nothing
            For Each objUser In Core.Users
                blnAdminRights = objUser.OrganizationAdmin Or objUser.Admin
                If objUser.OrganizationID = ID And blnAdminRights Then
                    GetAdminUser = objUser
                    Exit For
                End If
            Next
        Catch
            Core.SystemError("GetAdminUser", "")
            GetAdminUser = Nothing
        End Try

    End Function

    ''' <summary>
    ''' A hosted licence always uses the hosted name with a fixed suffix. Otherwise the Domain
    ''' override is used when it is non-empty, and the global mail server host name when it is not.
    ''' </summary>
    Public Function GetMyDomainName() As String
        On Error Resume Next

        'If the license is for a hosted account then it is simple
        If Core.MyLicence.Hosted Then
            GetMyDomainName = HostedDomainName & ".hosted-domain.example"
        Else
            'If we have an overide setting for the domain then return it
            If Len(Domain) > 0 Then
                GetMyDomainName = Domain
            Else
                'otherwise default to the global settings
                GetMyDomainName = Core.GlobalSettings.MailServerHostName
            End If
        End If

    End Function

    Public Sub New()
        MyBase.New()

        'Change the default status to enabled
        ID = Core.UniqueKey
        CreatedOn = Today
        ClassName = "Organization"
        Name = "Default"
        Enabled = True
        ' This second assignment wins, so CreatedOn holds the time of day as well as the date.
        CreatedOn = Now
        ' The expiry is 30 days from today at midnight. It has no effect while Evaluation keeps
        ' its default of False.
        EvaluationExpires = DateAdd(DateInterval.Day, 30, Today)
        ' Makes the first constant lookup parse Constants.
        intConstantNumber = -1
    End Sub
End Class
