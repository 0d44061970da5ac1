''' <summary>
''' Holds the settings of an LDAP update action: server, authentication type, secure-connection
''' flag, credentials, the target DN with attributes and values, the kind of update and where the
''' result is assigned. ActionDescription turns these into the markup line shown for the action, and
''' the XML property writes and reads them under matching tags so the action can be stored and
''' restored; the constructor gives each new instance a fresh ID.
''' </summary>
Public Class clsActionLDAPUpdate
    Public ID As String
    Public ClassName As String = "LDAPUpdate"
    Public ClassDesc As String = "LDAP Update"
    Public Enabled As Boolean = True

    Public Condition As String

    Public ServerName As String
    Public AuthenticationType As Integer
    Public SecureConnection As Boolean
    Public Username As String
    Public Password As String
    Public UpdateDN As String
    Public UpdateAttributes As String
    Public UpdateValues As String
    ''' <summary>
    ''' Read by ActionDescription as 0 Add, 1 Modify, 2 Delete; any other value gets no label.
    ''' </summary>
    Public UpdateType As Integer
    Public AssignTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim SearchScopeText As String = ""

            ' Each label carries its own spaces so it can sit between the server name and the DN;
            ' an UpdateType outside 0 to 2 leaves the label empty and the parts run together.
            Select Case UpdateType
                Case 0 : SearchScopeText = " Add "
                Case 1 : SearchScopeText = " Modify "
                Case 2 : SearchScopeText = " Delete "
            End Select

            ' Example: ServerName "dir1", UpdateType 2, UpdateDN "cn=Ann", AssignTo "R" gives " On
            ' dir1 Delete  DN cn=Ann (Assign Result To R)" after the description; an empty
            ' UpdateDN or AssignTo drops its part, since Len of Nothing is 0.
            Dim s As String = Core.MarkupClassDesc(ClassDesc, Condition) & " On " & Core.MarkUp(ServerName, Core.SyntaxColor.Param1) & _
            SearchScopeText & IIf(Len(UpdateDN) > 0, " DN " & Core.MarkUp(UpdateDN, Core.SyntaxColor.Param2), "") & _
            IIf(Len(AssignTo) > 0, Core.MarkUp(" (Assign Result To " & AssignTo & ")", Core.SyntaxColor.AssignToColor), "")

            ' Only the closing TextBlock tag is added here, so the markup is balanced only if the
            ' earlier text opened the element.
            s = s & "</TextBlock>"

            Return s

        End Get
    End Property
    Public Property XML() As String
        Get

            Try

                Dim oXML As New clsXML

                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Enabled, "Enabled")

                oXML.Append(ServerName, "ServerName")
                oXML.Append(AuthenticationType, "AuthenticationType")
                oXML.Append(SecureConnection, "SecureConnection")
                ' The tag is spelled "UserName" here and in the setter, unlike the field name;
                ' both sides must use the same spelling or the username will not load.
                oXML.Append(Username, "UserName")
                ' Paired with Extract's fourth argument True in the setter; change both together.
                oXML.AppendPassword(Password, "Password")
                oXML.Append(UpdateDN, "UpdateDN")
                oXML.Append(UpdateAttributes, "UpdateAttributes")
                oXML.Append(UpdateValues, "UpdateValues")
                oXML.Append(UpdateType, "UpdateType")
                oXML.Append(AssignTo, "AssignTo")

                ' Condition goes through AppendXML and is read with Extract's third argument True,
                ' unlike the plain fields.
                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML


            Catch ex As Exception
                ' On error the failure is reported and an empty string returned rather than a
                ' partial document.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim oXML As New clsXML
                oXML.XML = Value

                ' Values load in the order listed; if one throws, fields already read keep their
                ' new values and the rest keep their old ones.
                oXML.Extract(ID, "ID")
                oXML.Extract(Enabled, "Enabled")

                oXML.Extract(ServerName, "ServerName")
                oXML.Extract(AuthenticationType, "AuthenticationType")
                oXML.Extract(SecureConnection, "SecureConnection")
                oXML.Extract(Username, "UserName")
                oXML.Extract(Password, "Password", False, True)
                oXML.Extract(UpdateDN, "UpdateDN")
                oXML.Extract(UpdateAttributes, "UpdateAttributes")
                oXML.Extract(UpdateValues, "UpdateValues")
                oXML.Extract(UpdateType, "UpdateType")
                oXML.Extract(AssignTo, "AssignTo")

                oXML.Extract(Condition, "Condition", True)

            Catch ex As Exception
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ' Fresh key per instance; loading XML afterwards reads the saved ID over it.
        Me.ID = Core.UniqueKey()
    End Sub
End Class
