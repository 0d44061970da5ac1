''' <summary>
''' Represents an action that runs a stored snippet, referenced only by SnippetID. Its description
''' looks up the snippet's name in the Snippets collection. XML saves and restores the ID and the
''' Condition by tag name.
''' </summary>
Public Class clsActionInclude
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean

    Public Condition As String

    Public SnippetID As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strDescription As String = ""
            strDescription = MarkupClassDesc(ClassDesc, Condition)

            ' No Try guards this lookup, so whatever Snippets.Item does for an unknown SnippetID
            ' reaches the caller. The name follows the class description with no separator.
            strDescription &= MarkUp(Snippets.Item(SnippetID).Name, SyntaxColor.Param1)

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

                pkgXML.Append(SnippetID, "SnippetID")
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
                ' Only the ID is stored, so a renamed snippet shows its new name the next time the
                ' description is built.
                pkgXML.Extract(SnippetID, "SnippetID")
                pkgXML.Extract(Condition, "Condition", True)

            Catch
                SystemError(ClassName & ".setXML")
            End Try

        End Set
    End Property

    Public Sub New()
        ClassName = "Include"
        ClassDesc = "Execute Snippet"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
