''' <summary>
''' Holds the settings of an action that runs a named script and converts them to and from XML. The
''' constructor sets the class name, a fresh ID and Enabled. The XML property saves and restores the
''' script name and condition.
''' </summary>
Public Class clsActionScript
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public SBScriptToRun As String

    Sub New()
        ClassName = "Script"
        ' The description embeds AppTitle, so it follows the application's title.
        ClassDesc = "Run An " & AppTitle & " Script"
        ID = Core.UniqueKey
        Enabled = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String

            ' Only the class description and condition are shown; the script name is not part of
            ' the summary.
            str = MarkupClassDesc(ClassDesc, Condition)

            Return str & "</TextBlock>"
        End Get
    End Property

    Public Property XML As String
        Get
            Try
                Dim tXML As New clsXML

                tXML.Append(ClassName, "Class")
                tXML.Append(ID, "ID")
                tXML.Append(Enabled, "Enabled")
                ' SBScriptToRun is the only setting specific to this action that is stored.
                tXML.Append(SBScriptToRun, "SBScriptToRun")

                tXML.AppendXML(Condition, "Condition")

                XML = tXML.GetXML
                Return tXML.GetXML
            Catch
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)

            Try
                Dim tXML As New clsXML

                tXML.XML = Value

                tXML.Extract(ID, "ID", False, False)
                tXML.Extract(Enabled, "Enabled", False, False)
                tXML.Extract(SBScriptToRun, "SBScriptToRun", False, False)
                tXML.Extract(Condition, "Condition", True, False)
            Catch
                SystemError(ClassName & ".setXML", "")
            End Try

        End Set
    End Property

End Class
