''' <summary>
''' Holds the settings of an action that detects the language of a text and assigns the resulting
''' language code to a name. ActionDescription shows the text, or only its length when it is long.
''' The XML property stores and restores the settings, handling the password with the
''' password-specific clsXML calls.
''' </summary>
Public Class clsActionTLDetect
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public Text As String
    Public AssignTo As String

    Public QUAROVIOTranslateUsername As String
    Public QUAROVIOTranslatePassword As String

    ReadOnly Property ActionDescription() As String
        Get
            Dim desc As String = MarkupClassDesc(ClassDesc, Condition)
            ' Text under 100 characters is shown after a space; at 100 or more only its length
            ' appears, so 250 characters read "250 Characters". There is no On Error Resume Next
            ' here, so errors raised while building the line reach the caller.
            desc &= MarkUp(IIf(Len(Text) < 100, " " & Text, Len(Text) & " Characters"), SyntaxColor.Param1)
            If Len(AssignTo) > 0 Then desc &= MarkUp(" (Assign Language Code To " & AssignTo & ")", SyntaxColor.AssignToColor)
            desc &= "</TextBlock>"

            Return desc
        End Get
    End Property

    Property XML() As String
        Get
            Try
                Dim x As New clsXML

                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")

                x.Append(Text, "Text")
                x.Append(AssignTo, "AssignTo")
                x.Append(QUAROVIOTranslateUsername, "QUAROVIOTranslateUsername")
                ' The password is written with AppendPassword and read back by Extract with False,
                ' True, so both sides must change together.
                x.AppendPassword(QUAROVIOTranslatePassword, "QUAROVIOTranslatePassword")

                x.AppendXML(Condition, "Condition")

                Return x.GetXML()
            Catch
                SystemError(ClassName & ".getXML")
                Return ""
            End Try
        End Get

        Set(ByVal value As String)
            Try
                Dim x As New clsXML

                x.XML = value

                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")

                x.Extract(Text, "Text")
                x.Extract(AssignTo, "AssignTo")
                x.Extract(QUAROVIOTranslateUsername, "QUAROVIOTranslateUsername")
                x.Extract(QUAROVIOTranslatePassword, "QUAROVIOTranslatePassword", False, True)

                x.Extract(Condition, "Condition", True)
            Catch
                SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

    Public Sub New()
        ClassName = "TranslateDetect"
        ClassDesc = "Detect Language"
        ID = UniqueKey()
        Enabled = True
    End Sub
End Class
