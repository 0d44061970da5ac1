''' <summary>
''' Holds the settings of an LDAP search action (URL, login choice and credentials, OAuth string,
''' custom headers, element paths and where results are assigned). The XML property writes these
''' under named tags and reads the same tags back so the action can be saved and restored,
''' ActionDescription builds the markup line shown for it, and the constructor gives each new
''' instance a fresh ID.
''' </summary>
Public Class clsActionLDAPSearch
    Public ID As String
    Public ClassName As String = "LDAPSearch"
    Public ClassDesc As String = "LDAP Search"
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

            ' The assign-to note appears only when AssignTo has text, and Len of Nothing is 0; for
            ' example URL "dir/people" with AssignTo "Found" gives " From dir/people (Assign To
            ' Found)" after the marked-up description.
            Dim s As String = Core.MarkupClassDesc(ClassDesc, Condition) & " From " & Core.MarkUp(URL, Core.SyntaxColor.Param1) & _
            IIf(Len(AssignTo) > 0, Core.MarkUp(" (Assign To " & AssignTo & ")", Core.SyntaxColor.AssignToColor), "")

            ' Closes the TextBlock element, which this property never opens itself, so it relies
            ' on the preceding markup having opened it.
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
                ' Paired with Extract's fourth argument True in the setter; the two must change
                ' together.
                oXML.AppendPassword(Password, "Password")
                oXML.Append(OAuthString, "OAuthString")

                oXML.Append(AssignTo, "AssignTo")

                oXML.Append(ElementPaths, "ElementPaths")
                oXML.Append(ElementAssignTo, "ElementAssignTo")

                oXML.Append(CustomHeaders, "CustomHeaders")

                ' Written with AppendXML and read with Extract's third argument True, unlike the
                ' plain fields.
                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML


            Catch ex As Exception
                ' Errors are reported and "" returned, so a caller never receives a half-built
                ' document.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim oXML As New clsXML
                oXML.XML = Value

                ' Each Extract reads the tag the getter wrote; if one throws, fields already read
                ' keep their new values.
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
        ' Each new instance starts with a fresh key, which the XML setter replaces with the saved
        ' ID on load.
        Me.ID = Core.UniqueKey()
    End Sub
End Class
