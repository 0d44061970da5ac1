Option Explicit On
''' <summary>
''' Holds clsUser objects keyed by their ID, serialises them to and from one Users XML section, and
''' answers lookups by ID, name, credentials, email address and domain.
''' </summary>
Public Class colUsers
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' A Visual Basic Collection, so integer positions start at 1 and each user's ID is its string
    ''' key; adding a second user with an existing ID raises an error.
    ''' </summary>
    Private Collection As New Collection
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.Collection.GetEnumerator
    End Function
    Public Function AddXML(ByRef XML As String) As clsUser
        Try
            Dim ThisItem As New clsUser
            ThisItem.XML = XML
            ' A duplicate ID makes this Add fail, which is caught, logged through SystemError and
            ' turned into a Nothing result with the collection unchanged.
            Collection.Add(ThisItem, ThisItem.ID)
            Return ThisItem
        Catch : SystemError("colUsers.AddXML", "") : Return Nothing : End Try
    End Function
    Public Function Add(ByRef ThisItem As clsUser) As clsUser
        Try
            Collection.Add(ThisItem, ThisItem.ID)
            Return ThisItem
        Catch : SystemError("colUsers.Add", "") : Return Nothing : End Try
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return Me.Collection.Count
        End Get
    End Property
    ''' <summary>
    ''' The Integer overload removes by 1-based position, while the String overload removes by user
    ''' ID key.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        Me.Collection.Remove(Index)
    End Sub
    Public Sub Remove(ByVal Index As String)
        Me.Collection.Remove(Index)
    End Sub
    ''' <summary>
    ''' The position from UserNoFromID, UserNoFromName or UserNoFromCredentials can be passed here,
    ''' since all three count from 1 in collection order.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsUser
        Get
            Return Me.Collection.Item(Index)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As String) As clsUser
        Get
            Return Me.Collection.Item(Index)
        End Get
    End Property
    Public Property XML() As String
        Get
            Try
                Dim Section As New clsXML
                ' Users are written in collection order, each one's own XML nested inside the
                ' Users section.
                Section.XMLSectionStart("Users")
                For Each User As clsUser In Collection
                    Section.AppendXML(User.XML, "")
                Next
                Section.XMLSectionEnd("Users")
                Return Section.GetXML
            Catch : SystemError("colUsers.getXML", "") : Return "" : End Try
        End Get
        Set(ByVal value As String)
            Try
                Dim Section As New clsXML, UserSection As String = ""
                ' Clearing happens first, so if parsing fails partway the collection keeps only
                ' the users added before the error.
                Collection.Clear()
                Section.XML = value
                ' Each Extract call yields the next User section, and an empty result ends the
                ' loop below.
                Section.Extract(UserSection, "User", True, False)
                If UserSection.Length > 0 Then
                    Do
                        Dim ThisItem As New clsUser
                        ThisItem.XML = UserSection
                        Collection.Add(ThisItem, ThisItem.ID)
                        Section.Extract(UserSection, "User", True, False)
                    Loop Until UserSection.Length = 0
                End If
            Catch : SystemError("colUsers.setXML", "") : End Try
        End Set
    End Property
    Public ReadOnly Property XMLForOrganization(ForUser As clsUser) As String
        Get
            Try
                Dim Section As New clsXML
                Section.XMLSectionStart("Users")
                For Each User As clsUser In Collection
                    ' An Admin sees every user, an OrganizationAdmin sees every user in the same
                    ' organization, and anyone else sees only their own entry; for example, a
                    ' plain user of organization A gets a Users section holding just themselves.
                    If User.OrganizationID = ForUser.OrganizationID Or ForUser.Admin Then
                        If User.ID = ForUser.ID Or ForUser.Admin Or ForUser.OrganizationAdmin Then
                            Section.AppendXML(User.XML, "")
                        End If
                    End If
                Next
                Section.XMLSectionEnd("Users")
                Return Section.GetXML
            Catch : SystemError("colUsers.XMLForOrganization", "") : Return "" : End Try
        End Get
    End Property
    ''' <summary>
    ''' Only the argument is trimmed, not the stored IDs; when nothing matches, the function ends
    ''' without Return and yields 0.
    ''' </summary>
    Public Function UserNoFromID(ByVal ID As String) As Integer
        Try
            ID = ID.Trim
            Dim I As Integer = 0
            For Each U As clsUser In Me.Collection
                I += 1
                If U.ID = ID Then
                    Return I
                End If
            Next
        Catch : SystemError("colUsers.UserNoFromID", "") : End Try
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the first user with this UserName, or 0 when none match or
    ''' an error is caught.
    ''' </summary>
    Public Function UserNoFromName(ByVal Username As String) As Integer
        Try
            Dim Count As Integer = 0
            For Each User As clsUser In Me.Collection
                Count += 1
                If User.UserName = Username Then Return Count
            Next
        Catch : SystemError("colUsers.UserNoFromName", "") : End Try
    End Function
    Public Function OrganizationIDForUserID(ByVal UserID As String) As String
        Try
            Dim ID As String = ""
            For Each User As clsUser In Me.Collection
                ' The loop does not stop at a match, so if several users shared an ID the last
                ' one's organization would win.
                If User.ID = UserID Then ID = User.OrganizationID
            Next
            ' Falls back to the first organization's ID when the user is unknown or has no
            ' organization, and to an empty string when there are no organizations.
            If ID.Length = 0 Then If Organizations.Count > 0 Then ID = Organizations.Item(1).ID
            Return ID
        Catch : SystemError("colUsers.OrganizationIDForUserID", "") : Return "" : End Try
    End Function
    Public Function UserNoFromCredentials(ByVal Username As String, ByVal Password As String) As Integer
        Try
            ' A user matches when the stored password equals the given text or when Base64Compare
            ' pairs the stored value with this MD5 hash, so both stored forms are accepted.
            Dim MD5 As String = Core.MD5Hash(Password, "")
            Dim Count As Integer = 0
            For Each User As clsUser In Me.Collection
                Count += 1
                If User.UserName = Username Then
                    If User.Password = Password Or Core.Base64Compare(User.Password, MD5) Then
                        Return Count
                    End If
                End If
            Next
        Catch : SystemError("colUsers.UserNoFromCredentials", "") : End Try
    End Function
    Public Function UserFromCredentials(ByVal Username As String, ByVal Password As String) As clsUser
        Try
            ' Stays Nothing when no user name and password pair matches.
            UserFromCredentials = Nothing
            Dim MD5 As String = Core.MD5Hash(CStr(Password), "")
            For Each User As clsUser In Me.Collection
                If User.UserName = Username Then
                    If User.Password = Password Or Core.Base64Compare(User.Password, MD5) Then
                        UserFromCredentials = User : Exit Function
                    End If
                End If
            Next
        Catch : SystemError("colUsers.UserFromCredentials", "") : Return Nothing : End Try
    End Function
    Public Function FindUserFromEmail(ByVal ToAddress As String, Optional ByVal NotID As String = "") As clsUser
        Try
            ToAddress = ToAddress.Trim.ToLower
            FindUserFromEmail = Nothing
            Dim s As String, co As Integer, O As clsUserOrganization
            For Each U As clsUser In Me.Collection
                O = Organizations.Item(U.OrganizationID)
                If Not O Is Nothing Then
                    ' Users whose organization is not found, who have no Email, or whose ID equals
                    ' NotID are skipped.
                    If U.Email.Length > 0 And U.ID <> NotID Then
                        If U.EmailAddressDefault.ToLower = ToAddress Then
                            ' A default-address match is only recorded and the loop goes on, so a
                            ' later user matching on an alternate address returns first, and a
                            ' later default match replaces this one.
                            FindUserFromEmail = U
                        Else
                            For co = 1 To U.EmailCount
                                s = U.EmailAddress(CShort(co)).ToLower
                                If s.Length > 0 Then
                                    ' An entry without "@" is completed with the organization's
                                    ' domain, so an entry of "*" becomes "*@" plus that domain
                                    ' and, through Like, matches every mailbox of that domain.
                                    If InStr(1, s, "@") = 0 Then s = LCase(s & "@" & O.GetMyDomainName)
                                    If ToAddress Like s Then Return U
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Catch : SystemError("colUsers.FindUserFromEmail", "") : Return Nothing : End Try
    End Function
    Public Function FirstUserForOrganization(ByVal OrgID As String) As clsUser
        Try
            Dim O As clsUser = Nothing
            For Each O In Me.Collection
                ' Returns the first user in collection order with this organization ID, or Nothing
                ' if none.
                If O.OrganizationID = OrgID Then Return O
            Next
            Return Nothing
        Catch : SystemError("colUsers.FirstUserForOrganization", "") : Return Nothing : End Try
    End Function
    Public Function AcceptedDomain(ByVal Domain As String) As Boolean
        Try
            Domain = Domain.ToLower.Trim
            Dim PS As Short, s As String
            For Each U As clsUser In Me.Collection
                If U.Email.Length > 0 Then
                    For I As Short = 1 To U.EmailCount
                        ' Only addresses containing "@" count here, and the text after the first
                        ' "@" is compared; unlike FindUserFromEmail, bare entries are not
                        ' completed with a domain, and the result is False when nothing matches or
                        ' an error is caught.
                        PS = InStr(1, U.EmailAddress(I), "@")
                        If PS > 0 Then
                            s = Mid(U.EmailAddress(I), PS + 1)
                            If s.ToLower = Domain Then Return True
                        End If
                    Next
                End If
            Next
        Catch : SystemError("colUsers.AcceptedDomain", "") : End Try
    End Function
End Class
