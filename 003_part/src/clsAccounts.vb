''' <summary>
''' Holds records for messages, accounts, account triggers, validation actions, organizations, users
''' and folders, plus typed collections of them, and fills these records from XML text through
''' clsXML. Each collection's XML setter pulls one child element at a time, creates a new item and
''' passes that element to the item's own XML setter. Parsing therefore runs from COLAccounts to
''' clsAccount to clsAccountTrigger to clsActionValidation, and in the same way from COLUsers and
''' COLFolders to their items. Only clsUserOrganization and clsUser can also write themselves back
''' out as XML. The lookup helpers scan a collection from the start and compare by ID or name.
''' </summary>
Public Class clsMessage
    Public RecordNo As Integer = 0
    Public OrgID As String = ""
    Public Guid As String = ""
    Public MessageID As String = ""
    Public AccountID As String = ""
    Public ContentPlain As String = ""
    Public ContentHTML As String = ""
    Public HTMLFile As String = ""
    ''' <summary>
    ''' Nothing here sizes or fills RelatedItems, and NumRelatedItems is a separate field that is
    ''' not computed from the array.
    ''' </summary>
    Public RelatedItems As clsRelatedItem()
    Public NumRelatedItems As Integer
End Class

''' <summary>
''' One account and its list of triggers, created empty by New and then filled by assigning XML, as
''' COLAccounts does.
''' </summary>
Public Class clsAccount
    Public AccountID As String = ""
    Public OrganizationID As String = ""
    Public Name As String = ""
    Public Sample As Boolean = False
    Public Enabled As Boolean = True
    Public DropBox As Boolean = True
    Public DropBoxSubject As String = "Added Via Web Service"
    Public DropBoxToAddress As String = ""
    Public Triggers As COLTriggers
    Public Sub New()
        Me.Enabled = True
        ' Each new account gets a fresh UniqueKey and an empty COLTriggers, so Triggers is never
        ' Nothing and the XML setter can add to it straight away.
        Me.AccountID = UniqueKey()
        Me.Triggers = New COLTriggers
    End Sub
    ''' <summary>
    ''' Assigning this write-only property parses one account. Any triggers it finds are appended to
    ''' the existing Triggers collection; nothing is cleared first.
    ''' </summary>
    Public WriteOnly Property XML() As String

        Set(ByVal Value As String)
            Dim objXML As New clsXML
            Dim Triggers As String = ""
            Dim strTrigger As String
            Dim clsTrigger As clsXML

            objXML.XML = Value

            ' ExtractUntil is set to "Triggers" only while the account's own fields are read, and
            ' it is cleared before the Triggers element is pulled. Any new account-level field
            ' should be read inside this window.
            objXML.ExtractUntil = "Triggers"

            objXML.Extract(Me.AccountID, "AccountID", False, False)
            objXML.Extract(Me.OrganizationID, "OrganizationID", False, False)
            objXML.Extract(Me.Enabled, "Enabled", False, False)
            objXML.Extract(Me.Name, "Name", False, False)
            objXML.Extract(Me.Sample, "Sample", False, False)
            objXML.Extract(Me.DropBox, "DropBox", False, False)
            objXML.Extract(Me.DropBoxToAddress, "DropBoxToAddress", False, False)
            objXML.Extract(Me.DropBoxSubject, "DropBoxSubject", False, False)

            objXML.ExtractUntil = ""

            objXML.Extract(Triggers, "Triggers", True, False)

            If Triggers.Length > 0 Then
                clsTrigger = New clsXML
                strTrigger = ""

                ' A separate clsXML instance parses only the Triggers block, so searching for
                ' "Trigger" cannot run into the account-level fields.
                clsTrigger.XML = Triggers
                clsTrigger.Extract(strTrigger, "Trigger", False, False)

                ' The loop depends on each Extract call on the same parser returning the next
                ' Trigger element, and an empty string once none are left. An empty element adds
                ' nothing and ends the loop.
                Do
                    If strTrigger.Length > 0 Then
                        Me.Triggers.Add(New clsAccountTrigger)
                        ' The trigger is added before its XML is set, so its constructor defaults
                        ' and empty Validations exist before parsing begins. Count - 1 is the item
                        ' that was just added.
                        Me.Triggers(Me.Triggers.Count - 1).XML = strTrigger
                    End If

                    clsTrigger.Extract(strTrigger, "Trigger", False, False)
                Loop Until strTrigger.Length = 0
            End If

        End Set
    End Property
    ''' <summary>
    ''' Returns the first trigger whose TriggerID matches exactly, with case counted, or Nothing if
    ''' none matches.
    ''' </summary>
    Public Function TriggerFromID(ByVal TriggerID As String) As clsAccountTrigger
        Dim ct As clsAccountTrigger

        TriggerFromID = Nothing

        For Each ct In Triggers
            If ct.TriggerID = TriggerID Then
                Return ct

            End If

        Next

    End Function

    ''' <summary>
    ''' Searches the validations of every trigger without stopping early. With duplicate IDs, the
    ''' last match in trigger order and then validation order is returned; with no match, Nothing is
    ''' returned.
    ''' </summary>
    Public Function ValidationActionFromID(ByVal ID As String) As clsActionValidation
        Dim ct As clsAccountTrigger
        Dim av As clsActionValidation

        ValidationActionFromID = Nothing

        For Each ct In Triggers
            For Each av In ct.Validations
                If av.ID = ID Then
                    ValidationActionFromID = av

                End If
            Next
        Next

    End Function

End Class

''' <summary>
''' One trigger of an account, holding the validation actions parsed from its Trigger.Actions block.
''' </summary>
Public Class clsAccountTrigger
    Public Name As String = ""
    Public Enabled As Boolean = True
    Public TriggerID As String = ""
    Public Validations As COLValidations
    Public WriteOnly Property XML() As String

        Set(ByVal Value As String)
            Dim Actions As String
            Dim strAction As String
            Dim clsAction As clsXML
            Dim objXML As New clsXML

            objXML.XML = Value

            Actions = ""
            objXML.Extract(Me.TriggerID, "TriggerID", False, False)
            objXML.Extract(Me.Enabled, "TriggerEnabled", False, False)
            objXML.Extract(Me.Name, "TriggerName", False, False)
            ' The tag names here use dotted forms such as "Trigger.Actions" and "Trigger.Action",
            ' and the block is extracted with the keep-whole-XML flag so the inner action elements
            ' survive.
            objXML.Extract(Actions, "Trigger.Actions", True, False)

            If Actions.Length > 0 Then
                clsAction = New clsXML
                strAction = ""

                clsAction.XML = Actions
                clsAction.Extract(strAction, "Trigger.Action", True, False)

                Do
                    If strAction.Length > 0 Then
                        ' An action becomes a clsActionValidation only if its text contains the
                        ' literal "<Class>Validation</Class>". Actions of any other class are
                        ' skipped, and because the match is exact text, different spacing or
                        ' letter case will not match.
                        If InStr(1, strAction, "<Class>Validation</Class>") > 0 Then
                            Me.Validations.Add(New clsActionValidation)
                            Me.Validations(Me.Validations.Count - 1).XML = strAction
                        End If

                    End If

                    clsAction.Extract(strAction, "Trigger.Action", True, False)
                Loop Until strAction.Length = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' New runs before XML is assigned. It creates Validations there so the setter can add to it,
    ''' and it gives the trigger a fresh UniqueKey that parsing may replace.
    ''' </summary>
    Public Sub New()
        Me.TriggerID = UniqueKey()
        Me.Enabled = True
        Me.Validations = New COLValidations
    End Sub

End Class
''' <summary>
''' Organization record that can be written to and read from XML. Its field order in the getter
''' matches the order in the setter.
''' </summary>
Public Class clsUserOrganization
    Public ID As String = ""
    Public Name As String = ""
    Public EmailAddress As String = ""
    ''' <summary>
    ''' The field starts as today's date at midnight, but New overwrites it with the current date
    ''' and time.
    ''' </summary>
    Public CreatedOn As DateTime = Now.Date
    Public Enabled As Boolean = True
    Public MaxClients As Integer = 0
    Public MaxMessagesDay As Long = 0
    Public MaxMessagesMonth As Long = 0
    Public Evaluation As Boolean = False
    Public EvaluationExpires As DateTime = Now.Date
    Public Domain As String = ""
    Public Constants As String = ""
    Public AzureContainer As String = ""
    Public UTCOffsetMins As Integer = 0
    Public SentItemsFolderID As String = ""
    Public Sub New()
        Me.ID = UniqueKey()
        Me.CreatedOn = Now
    End Sub

    Public Property XML() As String
        Get
            ' With On Error Resume Next, a failing Append only skips that step. The getter can
            ' then return partial XML without raising an error.
            On Error Resume Next
            Dim objXML As New clsXML

            objXML.XMLSectionStart("Organization")
            objXML.Append(Me.ID, "ID")
            objXML.Append(Me.Name, "Name")
            objXML.Append(Me.EmailAddress, "EmailAddress")
            objXML.Append(Me.CreatedOn, "CreatedOn")
            objXML.Append(Me.MaxClients, "MaxClients")
            objXML.Append(Me.MaxMessagesDay, "MaxMessagesDay")
            objXML.Append(Me.MaxMessagesMonth, "MaxMessagesMonth")
            objXML.Append(Me.Evaluation, "Evaluation")
            objXML.Append(Me.EvaluationExpires, "EvaluationExpires")
            objXML.Append(Me.Enabled, "Enabled")
            objXML.Append(Me.Domain, "Domain")
            objXML.Append(Me.AzureContainer, "AzureContainer")
            objXML.AppendPassword(Me.Constants, "Constants")
            objXML.Append(Me.UTCOffsetMins, "UTCOffsetMins")
            objXML.Append(Me.SentItemsFolderID, "SentItemsFolderID")
            objXML.XMLSectionEnd("Organization")

            ' Assigning to the property name sets the getter's return value.
            XML = objXML.GetXML()

        End Get
        Set(ByVal Value As String)
            ' Here too errors are ignored, so a field whose extraction fails keeps its earlier
            ' value while later fields are still read.
            On Error Resume Next
            Dim objXML As New clsXML

            objXML.XML = Value

            objXML.Extract(Me.ID, "ID", False, False)
            objXML.Extract(Me.Name, "Name", False, False)
            objXML.Extract(Me.EmailAddress, "EmailAddress", False, False)
            objXML.Extract(Me.CreatedOn, "CreatedOn", False, False)
            objXML.Extract(Me.MaxClients, "MaxClients", False, False)
            objXML.Extract(Me.MaxMessagesDay, "MaxMessagesDay", False, False)
            objXML.Extract(Me.MaxMessagesMonth, "MaxMessagesMonth", False, False)
            objXML.Extract(Me.Evaluation, "Evaluation", False, False)
            objXML.Extract(Me.EvaluationExpires, "EvaluationExpires", False, False)
            objXML.Extract(Me.Enabled, "Enabled", False, False)
            objXML.Extract(Me.Domain, "Domain", False, False)
            objXML.Extract(Me.AzureContainer, "AzureContainer", False, False)
            objXML.Extract(Me.Constants, "Constants", False, True)
            objXML.Extract(Me.UTCOffsetMins, "UTCOffsetMins", False, False)
            objXML.Extract(Me.SentItemsFolderID, "SentItemsFolderID", False, False)

        End Set
    End Property
End Class
''' <summary>
''' A user account whose XML round-trips most of its fields.
''' </summary>
Public Class clsUser
    Public ID As String = ""
    Public UserName As String = ""
    Public Password As String = ""
    Public Fullname As String = ""
    Public Email As String = ""
    Public OrganizationID As String = ""
    Public OrganizationAdmin As Boolean = False
    Public OrganizationName As String = ""
    Public Organization As clsUserOrganization
    Public Admin As Boolean = False
    Public AllowPOP3Imap As Boolean = False
    Public Folders As String = ""
    Public Forward As Boolean = False
    Public ForwardTo As String = ""
    Public ForwardOnly As Boolean = False
    Public LoggedInOnce As Boolean = False
    ''' <summary>
    ''' Backing cache for DocumentRoot. It stays empty until that property is first read.
    ''' </summary>
    Private strDocumentRoot As String = ""
    Public Sub New()
        Me.ID = UniqueKey()

    End Sub
    ''' <summary>
    ''' Organization and OrganizationName are neither written nor read here, so they do not survive
    ''' an XML round trip.
    ''' </summary>
    Public Property XML() As String
        Get
            Dim objXML As New clsXML
            Dim strRet As String

            objXML.XMLSectionStart("User")
            objXML.Append(Me.ID, "ID")
            objXML.Append(Me.UserName, "UserName")
            objXML.Append(Me.Password, "Password")
            objXML.Append(Me.Fullname, "Fullname")
            objXML.Append(Me.Email, "Email")
            objXML.Append(Me.OrganizationID, "OrganizationID")
            objXML.Append(Me.OrganizationAdmin, "OrganizationAdmin")
            objXML.Append(Me.Admin, "Admin")
            ' The tag is spelled "AllowPop3Imap" in both directions, which differs in case from
            ' the field name. The getter and setter must keep the same spelling.
            objXML.Append(Me.AllowPOP3Imap, "AllowPop3Imap")
            objXML.Append(Me.Folders, "Folders")
            objXML.Append(Me.Forward, "Forward")
            objXML.Append(Me.ForwardTo, "ForwardTo")
            objXML.Append(Me.ForwardOnly, "ForwardOnly")
            ' LoggedInOnce written without Me refers to the same field.
            objXML.Append(LoggedInOnce, "LoggedInOnce")
            objXML.XMLSectionEnd("User")

            strRet = objXML.GetXML()
            Return strRet

        End Get
        Set(ByVal Value As String)
            Dim objXML As New clsXML

            objXML.XML = Value

            objXML.Extract(Me.ID, "ID", False, False)
            objXML.Extract(Me.UserName, "UserName", False, False)
            objXML.Extract(Me.Password, "Password", False, False)
            objXML.Extract(Me.Fullname, "Fullname", False, False)
            objXML.Extract(Me.Email, "Email", False, False)
            objXML.Extract(Me.OrganizationID, "OrganizationID", False, False)
            objXML.Extract(Me.OrganizationAdmin, "OrganizationAdmin", False, False)
            objXML.Extract(Me.Admin, "Admin", False, False)
            objXML.Extract(Me.AllowPOP3Imap, "AllowPop3Imap", False, False)
            objXML.Extract(Me.Folders, "Folders", False, False)
            objXML.Extract(Me.Forward, "Forward", False, False)
            objXML.Extract(Me.ForwardTo, "ForwardTo", False, False)
            objXML.Extract(Me.ForwardOnly, "ForwardOnly", False, False)
            objXML.Extract(LoggedInOnce, "LoggedInOnce", False, False)

        End Set
    End Property
    ''' <summary>
    ''' The path is built once, on the first read, from DDFPath, then PrepareFileName of
    ''' OrganizationName, then a trailing backslash, and the result is cached. If OrganizationName
    ''' changes afterwards, the returned path stays the same.
    ''' </summary>
    Public ReadOnly Property DocumentRoot() As String
        Get
            If Me.strDocumentRoot.Length = 0 Then
                Me.strDocumentRoot = DDFPath & PrepareFileName(Me.OrganizationName, "") & "\"
            End If
            DocumentRoot = Me.strDocumentRoot

        End Get
    End Property
End Class
''' <summary>
''' Folder record that can only be loaded from XML.
''' </summary>
Public Class clsUserFolder
    Public ID As String = ""
    Public UserID As String = ""
    Public Name As String = ""
    Public Parent As String = ""
    Public RecordNo As Long = 0
    Public Email As String = ""
    Public AccountID As String = ""
    Public OrganizationID As String = ""
    ''' <summary>
    ''' Write-only: each field is read from its own tag, and RecordNo is extracted into a Long.
    ''' </summary>
    Public WriteOnly Property XML() As String
        Set(ByVal Value As String)
            Dim objXML As New clsXML
            objXML.XML = Value

            objXML.Extract(Me.ID, "ID", False, False)
            objXML.Extract(Me.Name, "Name", False, False)
            objXML.Extract(Me.Parent, "Parent", False, False)
            objXML.Extract(Me.AccountID, "AccountID", False, False)
            objXML.Extract(Me.UserID, "UserID", False, False)
            objXML.Extract(Me.Email, "Email", False, False)
            objXML.Extract(Me.OrganizationID, "OrganizationID", False, False)
            objXML.Extract(Me.RecordNo, "RecordNo", False, False)

        End Set
    End Property

End Class

''' <summary>
''' A validation action parsed from an action element whose class is Validation.
''' </summary>
Public Class clsActionValidation
    Public ID As String = ""
    Public ConfirmationHTML As String = ""
    Public SurveyFieldsXML As String = ""
    Public ShowYesNoButtons As Boolean = False
    Public WriteOnly Property XML() As String
        Set(ByVal Value As String)
            Dim objXML As New clsXML

            objXML.XML = Value
            objXML.Extract(Me.ID, "ID", False, False)
            objXML.Extract(Me.ShowYesNoButtons, "ShowYesNoButtons", False, False)
            objXML.Extract(Me.ConfirmationHTML, "ConfirmationHTML", False, False)
            objXML.Extract(Me.SurveyFieldsXML, "SurveyFieldsXML", True, False) '' store this as entire xml

        End Set
    End Property
End Class

''' <summary>
''' Typed wrapper over CollectionBase. Item casts entries of the inner List to clsAccount, and index
''' errors come from List.
''' </summary>
Public Class COLAccounts
    Inherits System.Collections.CollectionBase

    Default Public Overloads Property Item(ByVal Index As Integer) As clsAccount
        Get
            Item = List(Index)
        End Get
        Set(ByVal value As clsAccount)
            List(Index) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the index of the new account as given by List.Add.
    ''' </summary>
    Public Function Add(ByVal Item As clsAccount) As Integer
        Add = List.Add(Item)
    End Function
    ''' <summary>
    ''' Parses every Account element and appends the results to the current contents, so assigning
    ''' XML twice duplicates the accounts.
    ''' </summary>
    Public WriteOnly Property XML() As String

        Set(ByVal Value As String)
            Dim strAccount As String
            Dim objXML As New clsXML

            strAccount = ""
            objXML.XML = Value
            objXML.Extract(strAccount, "Account", False, False)

            Do
                If strAccount.Length > 0 Then
                    Me.Add(New clsAccount)
                    ' Me(Me.Count - 1) uses the default Item property to reach the account just
                    ' added, so that its XML setter fills it in place.
                    Me(Me.Count - 1).XML = strAccount
                End If

                objXML.Extract(strAccount, "Account", False, False)
            Loop Until strAccount.Length = 0

        End Set
    End Property
    ''' <summary>
    ''' Returns the first account whose AccountID matches exactly, with case counted, or Nothing if
    ''' none matches.
    ''' </summary>
    Public Function AccountFromID(ByVal AccountID As String) As clsAccount
        Dim c1 As clsAccount

        For Each c1 In Me.List
            If c1.AccountID = AccountID Then
                Return c1

            End If

        Next

        Return Nothing
    End Function
End Class

''' <summary>
''' Typed list of triggers, filled by clsAccount's XML setter.
''' </summary>
Public Class COLTriggers
    Inherits System.Collections.CollectionBase

    Default Public Overloads Property Item(ByVal Index As Integer) As clsAccountTrigger
        Get
            Item = List(Index)
        End Get
        Set(ByVal value As clsAccountTrigger)
            List(Index) = value
        End Set
    End Property
    Public Function Add(ByVal Item As clsAccountTrigger) As Integer
        Add = List.Add(Item)
    End Function
End Class
''' <summary>
''' Typed list of validation actions, filled by clsAccountTrigger's XML setter.
''' </summary>
Public Class COLValidations
    Inherits System.Collections.CollectionBase

    Default Public Overloads Property Item(ByVal Index As Integer) As clsActionValidation
        Get
            Item = List(Index)
        End Get
        Set(ByVal value As clsActionValidation)
            List(Index) = value
        End Set
    End Property
    Public Function Add(ByVal Item As clsActionValidation) As Integer
        Add = List.Add(Item)
    End Function

End Class


Public Class COLUsers
    Inherits System.Collections.CollectionBase

    Default Public Overloads Property Item(ByVal Index As Integer) As clsUser
        Get
            Item = List(Index)
        End Get
        Set(ByVal value As clsUser)
            List(Index) = value
        End Set
    End Property
    Public Function Add(ByVal Item As clsUser) As Integer
        Add = List.Add(Item)
    End Function
    ''' <summary>
    ''' Follows the same append-only Extract loop as COLAccounts, handing each User element to a new
    ''' clsUser.
    ''' </summary>
    Public WriteOnly Property XML() As String

        Set(ByVal Value As String)
            Dim objXML As New clsXML
            Dim strUser As String = ""

            objXML.XML = Value
            objXML.Extract(strUser, "User", False, False)

            Do
                If strUser.Length > 0 Then
                    Me.Add(New clsUser)
                    Me(Me.Count - 1).XML = strUser
                End If

                objXML.Extract(strUser, "User", False, False)
            Loop Until strUser.Length = 0

        End Set
    End Property
    ''' <summary>
    ''' Compares user names without regard to case by lowercasing both sides, and returns the first
    ''' match or Nothing.
    ''' </summary>
    Public Function UserFromUserName(ByVal UserName As String) As clsUser
        Dim cu As clsUser

        UserFromUserName = Nothing
        For Each cu In Me
            If cu.UserName.ToLower = UserName.ToLower Then
                UserFromUserName = cu
                Exit For
            End If
        Next
    End Function

End Class
Public Class COLFolders
    Inherits System.Collections.CollectionBase

    Default Public Overloads Property Item(ByVal Index As Integer) As clsUserFolder
        Get
            Item = List(Index)
        End Get
        Set(ByVal value As clsUserFolder)
            List(Index) = value
        End Set
    End Property
    Public Function Add(ByVal Item As clsUserFolder) As Integer
        Add = List.Add(Item)
    End Function
    ''' <summary>
    ''' Follows the same append-only loop over Folder elements, giving each to a new clsUserFolder.
    ''' </summary>
    Public WriteOnly Property XML() As String

        Set(ByVal Value As String)
            Dim strFolder As String
            Dim objXML As New clsXML

            strFolder = ""
            objXML.XML = Value
            objXML.Extract(strFolder, "Folder", False, False)

            Do
                If strFolder.Length > 0 Then
                    Me.Add(New clsUserFolder)
                    Me(Me.Count - 1).XML = strFolder
                End If

                objXML.Extract(strFolder, "Folder", False, False)
            Loop Until strFolder.Length = 0
        End Set
    End Property
    ''' <summary>
    ''' Matches IDs without regard to case, since ToLower and LCase both lowercase. Returns the
    ''' first folder found, or Nothing.
    ''' </summary>
    Public Function FolderFromID(ByVal ID As String) As clsUserFolder
        Dim folder As clsUserFolder

        FolderFromID = Nothing
        For Each folder In Me
            If folder.ID.ToLower = LCase(ID) Then
                FolderFromID = folder
                Exit For

            End If
        Next
    End Function
End Class
