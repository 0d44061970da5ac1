''' <summary>
''' Holds a keyed, ordered set of clsUserFolder objects, keyed by each folder's ID, and converts
''' them to and from a "Folders" XML block. The XML property and the UserFoldersXML method both
''' build that block from each folder's own XML; UserFoldersXML filters the folders by what a given
''' user may see. The lookup methods scan the collection in insertion order and return the first
''' match, so the order folders were added decides ties. Delivery helpers map a recipient address or
''' domain to a folder through each folder's address list, using the organizations and global
''' settings held in Core. Errors are reported through Core.SystemError and turned into Nothing, an
''' empty string, False or 0 instead of being thrown.
''' </summary>
Public Class colUserFolders
    Implements System.Collections.IEnumerable
    Private Collection As Collection

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Collection.GetEnumerator
    End Function
    Public Sub New()
        Collection = New Collection
    End Sub
    ''' <summary>
    ''' Builds a folder from its XML and stores it under its ID. A duplicate ID makes Collection.Add
    ''' throw, so the folder is not stored and Nothing is returned.
    ''' </summary>
    Public Function AddXML(ByRef XML As String) As clsUserFolder
        Try
            Dim NewFolder As New clsUserFolder
            NewFolder.XML = XML
            Collection.Add(NewFolder, NewFolder.ID)
            AddXML = NewFolder

        Catch ex As Exception
            Core.SystemError("colFolders.AddXML", "")
            AddXML = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same keyed insert as AddXML for an existing folder object. A duplicate ID returns Nothing.
    ''' </summary>
    Public Function Add(ByRef NewFolder As clsUserFolder) As clsUserFolder
        Try
            Collection.Add(NewFolder, NewFolder.ID)
            Add = NewFolder
        Catch ex As Exception
            Core.SystemError("colUserFolders.Add", "")
            Add = Nothing
        End Try
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Count = Collection.Count
        End Get
    End Property
    ''' <summary>
    ''' Index is a 1-based position in the collection.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        Collection.Remove(Index)
    End Sub
    ''' <summary>
    ''' Index is a folder ID, the key given when the folder was added.
    ''' </summary>
    Public Sub Remove(ByVal Index As String)
        Collection.Remove(Index)
    End Sub
    ''' <summary>
    ''' 1-based position. An out-of-range value throws here, because this property has no Try block.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsUserFolder
        Get
            Item = Collection.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Looks up a folder by ID. An unknown ID throws, because this property has no Try block.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As String) As clsUserFolder
        Get
            Item = Collection.Item(Index)
        End Get
    End Property
    Public Property XML() As String
        Get
            ' Output is the folders' own XML, in collection order, wrapped in a single Folders
            ' section.
            Try
                Dim ThisElement As clsUserFolder
                Dim TempXML As New clsXML
                TempXML.XMLSectionStart("Folders")
                For Each ThisElement In Collection
                    TempXML.AppendXML(ThisElement.XML, "")
                Next
                TempXML.XMLSectionEnd("Folders")
                XML = TempXML.GetXML
            Catch ex As Exception
                Core.SystemError("colUserFolders.getXML", "")
                XML = ""
            End Try
        End Get
        Set(value As String)
            Dim TempXML As clsXML
            Dim TempString As String
            Try
                Dim Folder As clsUserFolder
                TempXML = New clsXML
                TempString = ""
                ' The existing folders are cleared before parsing, so a failure part-way leaves
                ' only the folders read so far.
                Collection.Clear()
                TempXML.XML = value
                ' The loop relies on each Extract call on the same clsXML giving the next Folder
                ' section, and an empty string once none remain.
                TempXML.Extract(TempString, "Folder", True, False)
                If TempString.Length > 0 Then
                    Do
                        Folder = New clsUserFolder
                        Folder.XML = TempString
                        ' A repeated folder ID throws here and ends the load at that point.
                        Collection.Add(Folder, Folder.ID)

                        TempXML.Extract(TempString, "Folder", True, False)
                    Loop Until TempString.Length = 0
                End If
            Catch ex As Exception
                Core.SystemError("colUserFolders.setXML", "")
            End Try
        End Set
    End Property
    Public Function UserFoldersXML(ByRef ForUser As clsUser) As String
        Try
            Dim ThisElement As clsUserFolder
            Dim TempXML As New clsXML
            Dim ToAdd As Boolean
            TempXML.XMLSectionStart("Folders")
            For Each ThisElement In Collection
                ToAdd = False
                ' Admins see every folder. Other users see only folders in their own organization:
                ' folders they own, plus others allowed by FolderIDS.
                If ThisElement.OrganizationID = ForUser.OrganizationID Or ForUser.Admin Then
                    If ThisElement.UserID = ForUser.ID Or ForUser.Admin Then
                        ToAdd = True
                    Else
                        ' An empty FolderIDS grants every folder in the organization. Otherwise
                        ' the folder's ID only has to appear somewhere inside the FolderIDS
                        ' string, because InStr matches substrings.
                        If ForUser.FolderIDS.Trim.Length = 0 Or InStr(1, ForUser.FolderIDS, ThisElement.ID) > 0 Then
                            ToAdd = True
                        End If
                    End If
                    If ToAdd Then
                        TempXML.AppendXML((ThisElement.XML), "")
                    End If
                End If
            Next
            TempXML.XMLSectionEnd("Folders")
            UserFoldersXML = TempXML.GetXML
        Catch ex As Exception
            Core.SystemError("colUserFolders.UserFolders", "")
            UserFoldersXML = ""
        End Try
    End Function
    ''' <summary>
    ''' Removes every folder linked to the account, matched on AccountID.
    ''' </summary>
    Public Sub DeleteForAccount(ByRef ThisAccount As Email2DB.clsAccount)
        Try
            Dim ThisFolder As Email2DB.clsUserFolder
            For Each ThisFolder In Collection
                If ThisFolder.AccountID = ThisAccount.AccountID Then
                    Collection.Remove(ThisFolder.ID)
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.DeleteForAccount", "")
        End Try
    End Sub
    ''' <summary>
    ''' Removes folders owned by the user, and only within the user's organization.
    ''' </summary>
    Public Sub DeleteForUser(ByRef ThisUser As Email2DB.clsUser)
        Try
            Dim User As Email2DB.clsUserFolder
            For Each User In Collection
                If User.UserID = ThisUser.ID And User.OrganizationID = ThisUser.OrganizationID Then
                    Collection.Remove(User.ID)
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.DeleteForUser", "")
        End Try
    End Sub
    ''' <summary>
    ''' Removes every folder that belongs to the organization.
    ''' </summary>
    Public Sub DeleteForOrganization(ByRef ThisOrg As Email2DB.clsUserOrganization)
        Try
            Dim UserFolder As Email2DB.clsUserFolder
            For Each UserFolder In Collection
                If UserFolder.OrganizationID = ThisOrg.ID Then
                    Collection.Remove(UserFolder.ID)
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFoldetrs.DeleteForOrganization", "")
        End Try
    End Sub
    ''' <summary>
    ''' The root is the first folder of the organization whose Parent is empty. The result is
    ''' Nothing if the organization has no such folder.
    ''' </summary>
    Public Function RootFolder(OrganizationID As String) As clsUserFolder
        Try
            Dim Folder As Email2DB.clsUserFolder
            RootFolder = Nothing

            For Each Folder In Collection
                If OrganizationID = Folder.OrganizationID Then
                    If Folder.Parent.Length = 0 Then
                        RootFolder = Folder
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.RootFolder", "")
            RootFolder = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the ID of the first folder tied to the account, by collection order, or an empty
    ''' string if none is.
    ''' </summary>
    Public Function AccountRootFolderID(ByRef ThisAccount As Email2DB.clsAccount) As String
        Try
            Dim TestFolder As Email2DB.clsUserFolder

            AccountRootFolderID = ""
            For Each TestFolder In Collection
                If TestFolder.AccountID = ThisAccount.AccountID Then
                    AccountRootFolderID = TestFolder.ID
                    Exit For
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.AccountRootFolderID", "")
            AccountRootFolderID = ""
        End Try
    End Function
    ''' <summary>
    ''' Gives the 1-based position of the folder in the collection, matching Item(Integer). An
    ''' unknown ID leaves the function at its default value of 0.
    ''' </summary>
    Public Function FolderNoFromID(ByVal FolderID As String) As Int16
        Try
            Dim Folder As Email2DB.clsUserFolder
            Dim FoldersNo As Int16

            FoldersNo = 0
            For Each Folder In Collection
                FoldersNo = FoldersNo + 1
                If Folder.ID = FolderID Then
                    FolderNoFromID = FoldersNo
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.FolderNoFromID", "")
        End Try
    End Function

    ''' <summary>
    ''' Finds the shared spam folder: one with no owning user, whose name is "spam" in any letter
    ''' case.
    ''' </summary>
    Public Function SpamFolder() As Email2DB.clsUserFolder
        Try
            Dim Folder As Email2DB.clsUserFolder
            SpamFolder = Nothing
            For Each Folder In Collection
                If Folder.UserID = "" And LCase(Folder.Name) = "spam" Then
                    SpamFolder = Folder
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.SpamFolder", "")
            SpamFolder = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only the folder whose ID is set in MailServerSpamFolder is checked. If that setting is
    ''' empty, the result is False.
    ''' </summary>
    Public Function ForSpamFolder(ByVal ToAddress As String) As Boolean
        Try
            ForSpamFolder = False
            If Core.GlobalSettings.MailServerSpamFolder.Length > 0 Then
                Dim Folder As Email2DB.clsUserFolder
                Dim EmailNo As Int16
                Dim EmailCount As Int16
                For Each Folder In Collection
                    If Folder.ID = Core.GlobalSettings.MailServerSpamFolder Then

                        EmailCount = Folder.EmailCount
                        For EmailNo = 1 To EmailCount
                            ' Both sides are lowercased, and the stored address is used as a Like
                            ' pattern, so wildcards such as * in a folder address match many
                            ' recipients.
                            If ToAddress.ToLower Like Folder.EmailAddress(EmailNo).ToLower Then
                                ForSpamFolder = True
                                Exit Function
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            Core.SystemError("colUserFolders.ForSpamFolder", "")
        End Try
    End Function

    ''' <summary>
    ''' Shared folder with no owning user, named "sent items" in any letter case.
    ''' </summary>
    Public Function SentItemsFolder() As Email2DB.clsUserFolder
        Try
            Dim Folder As Email2DB.clsUserFolder
            SentItemsFolder = Nothing
            For Each Folder In Collection
                If Folder.UserID.Length = 0 And Folder.Name.ToLower = "sent items" Then
                    SentItemsFolder = Folder
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.SentItemsFolder", "")
            SentItemsFolder = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the folder owned by the user and named "inbox" in any letter case, or Nothing.
    ''' </summary>
    Public Function UsersInBox(ByRef ThisUser As Email2DB.clsUser) As Email2DB.clsUserFolder
        Try
            Dim Folder As Email2DB.clsUserFolder
            UsersInBox = Nothing
            For Each Folder In Collection
                If Folder.UserID = ThisUser.ID Then
                    If Folder.Name.ToLower = "inbox" Then
                        UsersInBox = Folder
                        Exit Function
                    End If
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.UsersInBox", "")
            UsersInBox = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first folder with an address matching ToAddress. NotID skips one folder, so a
    ''' caller can look for a second match.
    ''' </summary>
    Public Function FindFolderForEmail(ByVal ToAddress As String, Optional ByRef NotID As String = "") As Email2DB.clsUserFolder
        Try
            Dim Folder As Email2DB.clsUserFolder
            Dim Org As Email2DB.clsUserOrganization
            Dim EmailNo As Int16
            Dim EmailCount As Int16
            Dim TestEmail As String
            FindFolderForEmail = Nothing
            For Each Folder In Collection
                If Folder.Email.Length > 0 And Folder.ID <> NotID Then
                    Org = Core.Organizations.Item(Folder.OrganizationID)
                    ' Folders whose organization cannot be found are skipped, since the domain is
                    ' needed to complete bare addresses.
                    If Not Org Is Nothing Then
                        EmailCount = Folder.EmailCount
                        For EmailNo = 1 To EmailCount
                            TestEmail = Folder.EmailAddress(EmailNo).ToLower
                            If TestEmail.Length > 0 Then
                                If InStr(1, TestEmail, "@") = 0 Then
                                    TestEmail = LCase(TestEmail & "@" & Org.GetMyDomainName)
                                End If
                                ' Only the stored address is lowercased, so ToAddress must already
                                ' be lowercase for the Like pattern to match.
                                If ToAddress Like TestEmail Then
                                    FindFolderForEmail = Folder
                                    Exit Function
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colUserFolders.FindFoldertForEmail", "")
            FindFolderForEmail = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True if any folder address has the given domain after its "@", ignoring letter case.
    ''' Otherwise the function leaves at its default of False.
    ''' </summary>
    Public Function AcceptedDomain(ByVal Domain As String) As Boolean
        Try
            Dim Folder As Email2DB.clsUserFolder
            Dim EmailNo As Int16
            Dim EmailCount As Int16
            Dim FoundAt As Int16
            Dim TestString As String
            Domain = Domain.ToLower
            For Each Folder In Collection
                If Folder.Email.Length > 0 Then
                    EmailCount = Folder.EmailCount
                    For EmailNo = 1 To EmailCount
                        FoundAt = InStr(1, Folder.EmailAddress(EmailNo), "@")
                        If FoundAt > 0 Then
                            TestString = Mid(Folder.EmailAddress(EmailNo), FoundAt + 1)
                            If TestString.ToLower = Domain Then
                                AcceptedDomain = True
                                Exit Function
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Core.SystemError("colFolders.AcceptedDomain", "")
        End Try
    End Function
    ''' <summary>
    ''' Returns the organization of the folder.
    ''' </summary>
    Public Function OrganizationIDForFolderID(ByVal FolderID As String) As String
        Try
            Dim Folder As Email2DB.clsUserFolder
            OrganizationIDForFolderID = ""
            For Each Folder In Collection
                If Folder.ID = FolderID Then
                    OrganizationIDForFolderID = Folder.OrganizationID
                    Exit For
                End If
            Next
            ' If the folder is unknown or its OrganizationID is empty, the ID of the first
            ' organization in Core.Organizations is used instead. The result is an empty string
            ' only if no organizations exist.
            If OrganizationIDForFolderID.Length = 0 Then
                If Core.Organizations.Count > 0 Then
                    OrganizationIDForFolderID = Core.Organizations.Item(1).ID
                End If
            End If
        Catch ex As Exception
            Core.SystemError("colFolders.OrganizationIDForFolderID", "")
            OrganizationIDForFolderID = ""
        End Try
    End Function
End Class
