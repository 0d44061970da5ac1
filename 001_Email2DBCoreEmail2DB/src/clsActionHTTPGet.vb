''' <summary>
''' Keeps the settings of an action that reads a web page, with an optional login, plain-text and
''' XML flags, and an AssignTo name. ActionDescription builds display markup from these settings,
''' and XML serializes them by tag name. The setter restores the persisted fields. ClassName and
''' ClassDesc come only from New, which also issues a fresh ID that a load then overwrites.
''' </summary>
Public Class clsActionHTTPGet
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean

    Public Condition As String

    Public URL As String
    Public Login As Short
    Public Username As String
    Public Password As String
    Public AssignTo As String
    Public PlainText As Boolean
    Public ToXML As Boolean

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strDescription As String = ""
            ' PlainText and a non-empty AssignTo each add a suffix, but ToXML is not shown. For
            ' example, PlainText with AssignTo "page" reads "... (Make Plain Text) (Assign To
            ' page)".
            strDescription = MarkupClassDesc(ClassDesc, Condition) & " To " & _
                MarkUp(URL, SyntaxColor.Param1) & _
                IIf(PlainText, MarkUp(" (Make Plain Text)", SyntaxColor.Param2), "") & _
                IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor), "")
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
                pkgXML.Append(URL, "URL")
                pkgXML.Append(Login, "Login")
                pkgXML.Append(Username, "Username")
                ' The password uses its own append call and is read back by Extract with the
                ' fourth argument set, so the two must change together.
                pkgXML.AppendPassword(Password, "Password")
                pkgXML.Append(AssignTo, "AssignTo")
                pkgXML.Append(PlainText, "PlainText")
                pkgXML.Append(ToXML, "ToXML")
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
                pkgXML.Extract(URL, "URL")
                pkgXML.Extract(Login, "Login")
                pkgXML.Extract(Username, "Username")
                pkgXML.Extract(Password, "Password", , True)
                pkgXML.Extract(AssignTo, "AssignTo")
                pkgXML.Extract(PlainText, "PlainText")
                pkgXML.Extract(ToXML, "ToXML")
                pkgXML.Extract(Condition, "Condition", True)


            Catch
                ' A failed load is reported under ClassName plus ".setXML", and fields extracted
                ' before the error keep their new values.
                SystemError(ClassName & ".setXML")
            End Try

        End Set
    End Property

    Public Sub New()
        ClassName = "HTTPGet"
        ClassDesc = "Read A Web Page"
        ID = UniqueKey()
        Enabled = True
    End Sub
End Class
