''' <summary>
''' Represents a mail user: login credentials, organization membership, admin rights, forwarding
''' settings, a comma-separated list of accessible folder IDs and one or more email addresses held
''' in a single Email string. Load and Save hand the object to Server, while the XML property
''' serializes the settings through clsXML. Several lookups scan the shared Organizations and
''' Folders collections: the organization name feeds DocumentRoot, and folder scans find the inbox
''' and the organization's root folder. UpdateEmailList normalizes Email to commas, and EmailCount
''' splits it once into a cached array whose count is reset when the object is read from XML.
''' </summary>
Public Class clsUser
    Public ID As String
    Public UserName As String
    Public Password As String
    Public Fullname As String
    Public Email As String
    Public OrganizationID As String
    Public OrganizationAdmin As Boolean
    Public Admin As Boolean
    Public AllowPOP3Imap As Boolean
    Public FolderIDS As String
    Public Forward As Boolean 'allow the forward of email
    Public ForwardTo As String 'asses of the forwarding friend
    Public ForwardOnly As Boolean 'email goes straight through (not stored)
    Public LoggedInOnce As Boolean 'the user has logged in and is not a dummy
    Public ClassName As String = "User"

    Private Emails() As String
    ''' <summary>
    ''' This is the number of entries in Emails. A value of 0 means the array has not been built, so
    ''' EmailCount rebuilds it on its next call.
    ''' </summary>
    Private emlCount As Int16
    ''' <summary>
    ''' The value is cached on the first read of DocumentRoot and is not recomputed afterwards, so a
    ''' later change of OrganizationID does not change it.
    ''' </summary>
    Private strDocumentRoot As String 'document root of the org db is just the org

    Public Function Load() As Boolean
        Return Server.GetUser(CType(Me, clsUser))
    End Function
    Public Function Save() As Boolean
        Return Server.PutUser(CType(Me, clsUser))
    End Function
    'Return/set the user in XML form
    Public Property XML() As String
        Get
            'This Returns the XML representation of the object
            Dim objXML As clsXML
            Try
                objXML = New clsXML
                ' Email is normalized before it is written, so the serialized list uses commas
                ' only.
                UpdateEmailList()

                objXML.XMLSectionStart(ClassName)
                objXML.Append(ID, "ID")
                objXML.Append(UserName, "UserName")
                objXML.Append(Password, "Password")
                objXML.Append(Fullname, "Fullname")
                objXML.Append(Email, "Email")
                objXML.Append(OrganizationID, "OrganizationID")
                objXML.Append(OrganizationAdmin, "OrganizationAdmin")
                objXML.Append(Admin, "Admin")
                objXML.Append(AllowPOP3Imap, "AllowPop3Imap")
                ' The folder list is stored under the tag Folders rather than FolderIDS, and the
                ' setter reads the same tag.
                objXML.Append(FolderIDS, "Folders")
                objXML.Append(Forward, "Forward")
                objXML.Append(ForwardTo, "ForwardTo")
                objXML.Append(ForwardOnly, "ForwardOnly")
                objXML.Append(LoggedInOnce, "LoggedInOnce")

                objXML.XMLSectionEnd(ClassName)
                XML = objXML.GetXML
            Catch
                SystemError("clsUser.getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            'This regenerates the object from XML
            Dim objXML As clsXML
            Try
                objXML = New clsXML
                ' Clearing emlCount drops the cached address array, so EmailCount splits Email
                ' again on its next call.
                emlCount = 0
                UpdateEmailList()
                objXML.XML = Value
                objXML.Extract(ID, "ID", False, False)
                objXML.Extract(UserName, "UserName", False, False)
                objXML.Extract(Password, "Password", False, False)
                objXML.Extract(Fullname, "Fullname", False, False)
                objXML.Extract(Email, "Email", False, False)
                objXML.Extract(OrganizationID, "OrganizationID", False, False)
                objXML.Extract(OrganizationAdmin, "OrganizationAdmin", False, False)
                objXML.Extract(Admin, "Admin", False, False)
                objXML.Extract(AllowPOP3Imap, "AllowPop3Imap", False, False)
                objXML.Extract(FolderIDS, "Folders", False, False)
                objXML.Extract(Forward, "Forward", False, False)
                objXML.Extract(ForwardTo, "ForwardTo", False, False)
                objXML.Extract(ForwardOnly, "ForwardOnly", False, False)
                objXML.Extract(LoggedInOnce, "LoggedInOnce", False, False)
            Catch
                SystemError("clsUser.setXML", "")
            End Try
        End Set
    End Property
    Public ReadOnly Property Organization() As String
        Get
            ' Errors are ignored, so an error or the absence of a matching organization leaves the
            ' result as Nothing instead of raising.
            On Error Resume Next
            Dim i As Int16

            For i = 1 To Organizations.Count
                If Organizations.Item(i).ID = OrganizationID Then
                    Organization = Organizations.Item(i).Name
                    Exit For
                End If
            Next
        End Get
    End Property
    Public ReadOnly Property EmailAddressDefault() As String
        Get
            'This is the default method od getting the email address of the user based on their username and the org domain they belong to
            Dim Domain As String
            Dim org As clsUserOrganization
            Try
                Domain = ""
                ' Organizations is looked up here by ID, unlike the positional loop in
                ' Organization. A missing organization or an empty domain falls back to the mail
                ' server host name, so user jo in an organization without a domain gets jo@
                ' followed by GlobalSettings.MailServerHostName.
                org = Organizations.Item(OrganizationID)
                If Not org Is Nothing Then
                    Domain = org.GetMyDomainName
                End If
                'Use default domain type
                If Domain.Length = 0 Then Domain = GlobalSettings.MailServerHostName

                EmailAddressDefault = Me.UserName & "@" & Domain
            Catch
                SystemError("clsUser.EmailAddressDefault", "")
                EmailAddressDefault = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property INBoxID() As String
        Get
            Dim ThisFolder As clsUserFolder

            Try
                INBoxID = ""
                ' Only folders owned by this user and named inbox, in any letter case, match. The
                ' first match wins, and an empty string means none was found.
                For Each ThisFolder In Folders
                    If ThisFolder.UserID = ID Then
                        If ThisFolder.Name.ToLower = "inbox" Then
                            INBoxID = ThisFolder.ID
                            Exit For
                        End If
                    End If
                Next
            Catch
                SystemError("clsUser.INBoxID", "")
                INBoxID = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property INBox() As clsUserFolder
        Get
            Dim ThisFolder As clsUserFolder

            Try
                INBox = Nothing
                ' This is the same search as INBoxID, but it returns the folder object, or Nothing
                ' when there is no match.
                For Each ThisFolder In Folders
                    If ThisFolder.UserID = ID Then
                        If ThisFolder.Name.ToLower = "inbox" Then
                            INBox = ThisFolder
                            Exit For
                        End If
                    End If
                Next
            Catch
                SystemError("clsUser.Inbox", "")
                INBox = Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property DocumentRoot() As String
        Get
            Try

                ' The root is built once from DDFPath plus the organization name made file-safe,
                ' with a trailing backslash, and CheckDir is called on it before first use.
                If Len(strDocumentRoot) = 0 Then
                    strDocumentRoot = DDFPath & PrepareFileName(Organization, "", False) & "\"
                    CheckDir(strDocumentRoot)
                End If
                DocumentRoot = strDocumentRoot
            Catch
                SystemError("clsUser.DocumentRoot", "")
                DocumentRoot = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Semicolons and line breaks all become commas, and one trailing comma is dropped; for
    ''' example, a;b followed by CRLF becomes a,b,, and then a,b. Errors are ignored.
    ''' </summary>
    Private Sub UpdateEmailList()
        On Error Resume Next
        'Update the email list property

        If Email.Length = 0 Then Exit Sub
        ' vbCrLf is replaced before vbLf so that a Windows line break turns into one comma; in the
        ' reverse order the carriage return would remain.
        Email = Replace(Email, ";", ",")
        Email = Replace(Email, vbCrLf, ",")
        Email = Replace(Email, vbLf, ",")

        ' Only one trailing comma is removed. Doubled separators inside the list remain and split
        ' into empty entries, which EmailList skips.
        If Mid(Email, Len(Email), 1) = "," Then Email = Mid(Email, 1, Len(Email) - 1)

    End Sub

    Public Function EmailCount() As Int16
        On Error Resume Next
        ' Splitting happens only while emlCount is 0, so the array is built once per load. A
        ' single address with no commas yields a count of 1, and an empty Email keeps the count at
        ' 0.
        If emlCount = 0 Then
            If Email.Length > 0 Then
                UpdateEmailList()
                Emails = Split(Email, ",")
                emlCount = UBound(Emails) + 1
            End If
        End If
        EmailCount = emlCount
    End Function

    Public Function EmailAddress(ByVal Index As Int16) As String
        On Error Resume Next
        Dim NumEmails As Int16

        NumEmails = EmailCount()
        ' Index is 1-based, so Index 1 reads Emails(0). Values outside 1 to the count leave the
        ' result unset.
        If Index > 0 And Index <= NumEmails Then
            EmailAddress = Emails(Index - 1)
        End If
    End Function

    Public Function EmailList() As String
        Dim i As Int16
        Dim thislist As String

        Try

            thislist = ""
            If EmailCount() > 0 Then
                ' The non-empty addresses are joined with CRLF; for example, a,,b gives a and b on
                ' two lines.
                For i = 0 To UBound(Emails)
                    If Emails(i).Length > 0 Then
                        If thislist.Length > 0 Then thislist = thislist & vbCrLf
                        thislist = thislist & Emails(i)
                    End If
                Next
            End If
            EmailList = thislist
        Catch
            SystemError("clsUser.EmailList", "")
            EmailList = ""
        End Try
    End Function

    Public Function HasAccess(ByVal SuppliedUsername As String, ByVal SuppliedPassword As String) As Boolean
        On Error Resume Next

        HasAccess = False
        ' Access requires both the username and the password to equal the stored values.
        If UserName = SuppliedUsername And Password = SuppliedPassword Then
            HasAccess = True
        End If

    End Function

    Public Function HasAccessToFolder(ByVal FolderID As String) As Boolean
        Try
            ' Admins get every folder. Otherwise access comes from FolderID appearing in the
            ' FolderIDS text or from the folder belonging to the user's organization. An empty
            ' FolderID returns False.
            If Admin = True Then
                HasAccessToFolder = True
                Exit Function
            End If
            HasAccessToFolder = False
            If FolderID.Length > 0 Then

                'Do we have individual folder access??
                If InStr(1, FolderIDS, FolderID) > 0 Then
                    HasAccessToFolder = True
                    Exit Function
                End If

                If HasAccessToFolder = False Then

                    'Get the top level folder in this tree and determine for the folder branch, whether
                    'the user has access
                    'folders at this top level can be organizational or user specific

                    If Folders.Item(FolderID).OrganizationID = Me.OrganizationID Then
                        HasAccessToFolder = True
                        Exit Function
                    End If


                End If
            End If

        Catch
            SystemError("clsUser.HasAccessToFolder", "")
        End Try
    End Function

    Public Sub AddFolder(ByRef ThisFolder As clsUserFolder)
        Try
            ' Folders from another organization are ignored, and an ID already found in the list
            ' is not added again. A comma is inserted only when the list does not already end in
            ' one; for example, f1 plus f2 gives f1,f2.
            If ThisFolder.OrganizationID <> Me.OrganizationID Then Exit Sub
            'Add the folder internally
            If Me.FolderIDS.Length > 0 Then
                If InStr(1, Me.FolderIDS, ThisFolder.ID) = 0 Then
                    If Mid(FolderIDS, FolderIDS.Length, 1) <> "," Then FolderIDS = FolderIDS & ","
                Else
                    Exit Sub
                End If
            End If
            FolderIDS = FolderIDS & ThisFolder.ID
        Catch
            SystemError("clsUser.AddFolder", "")
        End Try
    End Sub

    Public Sub RemoveFolder(ByRef ThisFolder As clsUserFolder)
        Try
            If Me.FolderIDS.Length > 0 Then
                If InStr(1, FolderIDS, ThisFolder.ID) > 0 Then
                    ' The ID text is removed wherever it appears, and the resulting double comma
                    ' is collapsed. For example, removing f2 from f1,f2,f3 gives f1,f3, while
                    ' removing f1 leaves ,f2,f3.
                    FolderIDS = Replace(FolderIDS, ThisFolder.ID, "")
                    FolderIDS = Replace(FolderIDS, ",,", ",")
                End If
                FolderIDS = FolderIDS.Trim
                ' A list reduced to a lone comma is emptied.
                If FolderIDS = "," Then FolderIDS = ""
            End If
        Catch
            SystemError("clsUser.RemoveFolder", "")
        End Try

    End Sub

    Public Function ProcessedMessagesRootFolder() As clsUserFolder
        Dim ThisFolder As clsUserFolder

        Try
            ProcessedMessagesRootFolder = Nothing
            ' The method returns the first folder of the user's organization that has no owning
            ' user and no parent, which is the top of the organization's shared tree, or Nothing
            ' if there is none.
            For Each ThisFolder In Folders
                If Me.OrganizationID = ThisFolder.OrganizationID Then
                    If ThisFolder.UserID = "" And ThisFolder.Parent = "" Then
                        ProcessedMessagesRootFolder = ThisFolder
                        Exit For
                    End If
                End If
            Next
        Catch
            SystemError("clsUser.ProcessedMessagesRootFolder", "")
            ProcessedMessagesRootFolder = Nothing
        End Try
    End Function

    Public Sub New()
        ' Each new user gets a fresh key from UniqueKey.
        ID = UniqueKey()
    End Sub

End Class
