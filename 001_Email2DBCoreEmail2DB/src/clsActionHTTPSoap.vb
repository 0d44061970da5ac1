''' <summary>
''' Configures an action that calls a web service method found through an asmx URL. It carries an
''' optional login, parameter names and values, a SOAP packet string, a namespace prefix and
''' assignment names. ActionDescription shows the URL and the method. XML saves and restores each
''' setting field by tag name, so every Append tag needs a matching Extract tag. New sets the fixed
''' class name and description, a fresh ID and Enabled.
''' </summary>
Public Class clsActionHTTPSoap
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean

    Public Condition As String

    Public Login As Short
    Public Username As String
    Public Password As String

    Public Method As String
    Public MethodURI As String 'target URI as defined by the called asmx file
    Public ActionURI As String 'For web services, this is being called action of the targetURI
    Public AsmxURL As String 'url of asmx with parameters and return elements in it
    ''' <summary>
    ''' Both lists are stored and serialized as one string each, and nothing here splits them on the
    ''' bar.
    ''' </summary>
    Public ParamNames As String 'vertical bar-delemited list of the names of the parameters to method
    Public ParamValues As String 'vertical bar-delemited list of the values of the parameters to method
    Public ReturnedAssignFrom As String
    Public ReturnedAssignTo As String
    Public AssignTo As String
    Public NameSpacePrefix As String
    Public SOAPPacket As String
    Public ValueFormat As Short 'how the text should be formated before being inserted

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strDescription As String = ""
            strDescription = MarkupClassDesc(ClassDesc, Condition) & " At " & _
                MarkUp(AsmxURL, SyntaxColor.Param1) & _
                MarkUp(" (" & Method & ")", SyntaxColor.Param2)
            strDescription &= "</TextBlock>"
            Return strDescription
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim pkgXML As New clsXML
                pkgXML.Append(ClassName, "Class")
                pkgXML.Append(ID, "ID")
                pkgXML.Append(Enabled, "Enabled")

                pkgXML.Append(Login, "Login")
                pkgXML.Append(Username, "Username")
                pkgXML.AppendPassword(Password, "Password")

                pkgXML.Append(Method, "Method")
                pkgXML.Append(MethodURI, "MethodURI")
                pkgXML.Append(ActionURI, "ActionURI")
                pkgXML.Append(AsmxURL, "AsmxURL")
                pkgXML.Append(ParamNames, "ParamNames")
                pkgXML.Append(ParamValues, "ParamValues")
                pkgXML.Append(ReturnedAssignFrom, "ReturnedAssignFrom")
                pkgXML.Append(ReturnedAssignTo, "ReturnedAssignTo")
                pkgXML.Append(NameSpacePrefix, "NameSpacePrefix")
                ' The SOAPPacket field is saved under the tag "SoapPacket", with different casing,
                ' and the setter reads the same tag, so both spellings must stay matched.
                pkgXML.Append(SOAPPacket, "SoapPacket")
                pkgXML.Append(AssignTo, "AssignTo")
                pkgXML.Append(ValueFormat, "ValueFormat")
                ' Condition goes through AppendXML rather than Append and is read back with the
                ' third Extract argument set.
                pkgXML.AppendXML(Condition, "Condition")

                Return pkgXML.GetXML

            Catch
                SystemError(ClassName & ".getXML")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)

            Try

                Dim pkgXML As New clsXML
                pkgXML.XML = Value

                pkgXML.Extract(ID, "ID")
                pkgXML.Extract(Enabled, "Enabled")

                pkgXML.Extract(Login, "Login")
                pkgXML.Extract(Username, "Username")
                ' Through the fourth Extract argument, this read is paired with the AppendPassword
                ' call in the getter.
                pkgXML.Extract(Password, "Password", , True)

                pkgXML.Extract(Method, "Method")
                pkgXML.Extract(MethodURI, "MethodURI")
                pkgXML.Extract(ActionURI, "ActionURI")
                pkgXML.Extract(AsmxURL, "AsmxURL")
                pkgXML.Extract(ParamNames, "ParamNames")
                pkgXML.Extract(ParamValues, "ParamValues")
                pkgXML.Extract(ReturnedAssignFrom, "ReturnedAssignFrom")
                pkgXML.Extract(ReturnedAssignTo, "ReturnedAssignTo")
                pkgXML.Extract(NameSpacePrefix, "NameSpacePrefix")
                pkgXML.Extract(SOAPPacket, "SoapPacket")
                pkgXML.Extract(AssignTo, "AssignTo")
                pkgXML.Extract(ValueFormat, "ValueFormat")
                pkgXML.Extract(Condition, "Condition", True)

            Catch
                ' Any error stops the load part way through, so fields before it hold the new
                ' values and later ones keep the old.
                SystemError(ClassName & ".setXML")
            End Try

        End Set
    End Property

    Public Sub New()
        ClassName = "HTTPSoap"
        ClassDesc = "Call A Web Service"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
