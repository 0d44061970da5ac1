''' <summary>
''' Describes an action that posts to a URL, carrying variable and value strings, an optional login,
''' custom headers and an AssignTo name. Unlike the sibling actions, its tag names carry an HTTP
''' prefix. The getter and setter must keep using the same tags for saved actions to load.
''' </summary>
Public Class clsActionHTTPPost
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean

    Public Condition As String

    Public HTTPUrl As String


    Public HTTPVars As String
    Public HTTPValues As String

    Public HTTPLogin As Short
    Public HTTPUser As String
    Public HTTPPass As String
    Public CustomHeaders As String

    Public AssignTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strDescription As String = ""
            ' Only the URL is shown; variables, values, headers and login never appear in the
            ' description.
            strDescription = MarkupClassDesc(ClassDesc, Condition) & " To " & _
                MarkUp(HTTPUrl, SyntaxColor.Param1)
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

                pkgXML.Append(HTTPUrl, "HTTPUrl")
                ' HTTPVars and HTTPValues are kept as single strings, and nothing here splits or
                ' pairs them.
                pkgXML.Append(HTTPValues, "HTTPValues")
                pkgXML.Append(HTTPVars, "HTTPVars")
                pkgXML.Append(HTTPLogin, "HTTPLogin")
                pkgXML.Append(HTTPUser, "HTTPUser")
                ' The password is the one field using AppendPassword, and it is matched by the
                ' flagged Extract in the setter.
                pkgXML.AppendPassword(HTTPPass, "HTTPPass")

                pkgXML.Append(AssignTo, "AssignTo")
                pkgXML.Append(CustomHeaders, "CustomHeaders")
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

                pkgXML.Extract(HTTPUrl, "HTTPUrl")

                pkgXML.Extract(HTTPValues, "HTTPValues")
                pkgXML.Extract(HTTPVars, "HTTPVars")

                pkgXML.Extract(HTTPLogin, "HTTPLogin")
                pkgXML.Extract(HTTPUser, "HTTPUser")
                pkgXML.Extract(HTTPPass, "HTTPPass", , True)

                pkgXML.Extract(AssignTo, "AssignTo")
                pkgXML.Extract(CustomHeaders, "CustomHeaders")
                ' Unlike the plain fields, Condition is stored with AppendXML and read with the
                ' third Extract argument set.
                pkgXML.Extract(Condition, "Condition", True)


            Catch
                ' On failure the error names ClassName with ".setXML", and fields extracted
                ' earlier stay updated.
                SystemError(ClassName & ".setXML")
            End Try

        End Set
    End Property

    Public Sub New()
        ClassName = "HTTPPost"
        ClassDesc = "Post To Web Page"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
