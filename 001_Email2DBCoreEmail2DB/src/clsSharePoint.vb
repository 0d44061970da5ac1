Option Compare Text

''' <summary>
''' Holds the settings of one SharePoint action and round-trips them through the XML property.
''' FedAuth, Rtfa and Expires are private, so they can be set and read only through that XML.
''' </summary>
Public Class clsSharePoint
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public HasError As Boolean
    Public LastError As String
    Private FedAuth As String
    Private Rtfa As String
    Private Expires As Date
    Public Username As String
    Public Password As String
    Public URL As String
    Public Site As String
    Public Authentication As String
    Public ReadOnly Property ActionDescription() As String
        Get
            ' With both Site and Username set, this gives the marked-up class description, then "
            ' To " and the URL followed by the site in parentheses and " with account " and the
            ' username, all marked up as Param1.
            ActionDescription = MarkupClassDesc(ClassDesc) & " To " & MarkUp(URL & IIf(Len(Site) > 0, " (" & Site & ")", "") & IIf(Len(Username) > 0, " with account " & Username, ""), SyntaxColor.Param1)
            ActionDescription = ActionDescription & "</TextBlock>"
        End Get
    End Property
    Public Property XML() As String
        Get
            Try
                Dim MyXML As New clsXML
                MyXML.Append(ClassName, "Class")
                MyXML.Append(ID, "ID")
                MyXML.Append(Username, "Username")
                ' The password is written with AppendPassword; the setter reads it back with the
                ' decrypt flag, so both sides must stay paired.
                MyXML.AppendPassword(Password, "Password")
                MyXML.Append(Site, "Site")
                MyXML.Append(URL, "URL")
                MyXML.Append(FedAuth, "FedAuth")
                MyXML.Append(Rtfa, "rtFa")
                MyXML.Append(Expires, "Expires")
                MyXML.Append(Authentication, "Authentication")
                Return MyXML.GetXML
            Catch
                SystemError(ClassName & ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            ' The setter does not read Class or ID, so ClassName and ID keep their current values
            ' when XML is assigned.
            Try
                Dim MyXML As New clsXML
                MyXML.XML = Value
                MyXML.Extract(Username, "Username")
                MyXML.Extract(Password, "Password", , True) ' Decrypt
                MyXML.Extract(Site, "Site")
                MyXML.Extract(URL, "URL")
                MyXML.Extract(FedAuth, "FedAuth")
                MyXML.Extract(Rtfa, "rtFa")
                MyXML.Extract(Expires, "Expires")
                MyXML.Extract(Authentication, "Authentication")
            Catch
                SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property
End Class
