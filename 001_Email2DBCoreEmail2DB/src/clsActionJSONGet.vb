''' <summary>
''' Holds the settings of a JSON read action (URL, login choice and credentials, OAuth string,
''' custom headers, element paths and assign-to targets) and turns them to and from an XML string so
''' the action can be stored and restored. The XML getter writes each setting under a tag and the
''' setter reads the same tags back, so the two lists must keep identical tag names.
''' ActionDescription builds the markup line shown for the action, and the constructor gives each
''' new instance a fresh ID.
''' </summary>
Public Class clsActionJSONGet
    Public ID As String
    Public ClassName As String = "JSONGet"
    Public ClassDesc As String = "Read JSON Document"
    Public Enabled As Boolean = True

    Public Condition As String

    Public URL As String
    Public Login As Integer

    Public Username As String
    Public Password As String
    Public OAuthString As String

    Public AssignTo As String

    Public ElementPaths As String
    Public ElementAssignTo As String

    Public CustomHeaders As String

    Public ReadOnly Property ActionDescription() As String
        Get

            ' The assign-to note is added only when AssignTo has text, and Len returns 0 for
            ' Nothing, so an unset AssignTo simply drops it; for example URL "api/items" with
            ' AssignTo "Result" gives the marked-up description, then " From api/items (Assign To
            ' Result)".
            Dim s As String = Core.MarkupClassDesc(ClassDesc, Condition) & " From " & Core.MarkUp(URL, Core.SyntaxColor.Param1) & _
            IIf(Len(AssignTo) > 0, Core.MarkUp(" (Assign To " & AssignTo & ")", Core.SyntaxColor.AssignToColor), "")

            ' Only the closing TextBlock tag is written here, so the markup is balanced only if
            ' the text produced before it opened that element.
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

                oXML.Append(URL, "URL")
                oXML.Append(Login, "Login")
                oXML.Append(Username, "Username")
                ' The password is written through AppendPassword and read back by Extract with its
                ' fourth argument True; these two calls are a pair and must be changed together.
                oXML.AppendPassword(Password, "Password")
                oXML.Append(OAuthString, "OAuthString")

                oXML.Append(AssignTo, "AssignTo")

                oXML.Append(ElementPaths, "ElementPaths")
                oXML.Append(ElementAssignTo, "ElementAssignTo")

                oXML.Append(CustomHeaders, "CustomHeaders")

                ' Condition is written with AppendXML and read with Extract's third argument True,
                ' unlike the plain fields; keep both sides matched.
                oXML.AppendXML(Condition, "Condition")


                Return oXML.GetXML


            Catch ex As Exception
                ' Any failure is reported and an empty string returned, so callers get "" rather
                ' than a partial document.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim oXML As New clsXML
                oXML.XML = Value

                ' Fields are filled in the order listed; if one step throws, the catch reports it,
                ' fields already read keep their new values and later ones keep what they had.
                oXML.Extract(ID, "ID")
                oXML.Extract(Enabled, "Enabled")

                oXML.Extract(URL, "URL")
                oXML.Extract(Login, "Login")
                oXML.Extract(Username, "Username")
                oXML.Extract(Password, "Password", False, True)
                oXML.Extract(OAuthString, "OAuthString")

                oXML.Extract(AssignTo, "AssignTo")

                oXML.Extract(ElementPaths, "ElementPaths")
                oXML.Extract(ElementAssignTo, "ElementAssignTo")

                oXML.Extract(CustomHeaders, "CustomHeaders")

                oXML.Extract(Condition, "Condition", True)

            Catch ex As Exception
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ' Each new instance gets a fresh key; setting XML afterwards reads the saved ID tag into
        ' this field.
        Me.ID = Core.UniqueKey()
    End Sub
End Class
