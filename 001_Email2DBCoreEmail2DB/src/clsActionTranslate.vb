''' <summary>
''' Holds the settings of an action that translates text from one language code to another and
''' assigns the result to a name. ActionDescription shows the text, or its length, with both
''' language codes passed through LanguageName. The XML property writes and reads every setting
''' through clsXML, storing the password with the password-specific calls. New sets the class name,
''' a fresh ID, Enabled and a source language of en.
''' </summary>
Public Class clsActionTranslate
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public FromLang As String
    Public ToLang As String
    Public Text As String
    Public IsHTML As Boolean
    Public PreservePlainTextFormatting As Boolean
    Public AssignTo As String

    Public QUAROVIOTranslateUsername As String
    Public QUAROVIOTranslatePassword As String

    ReadOnly Property ActionDescription() As String
        Get
            Dim desc As String
            desc = MarkupClassDesc(ClassDesc, Condition)
            ' As in the detect action, text under 100 characters is shown in full and longer text
            ' only as its length. The words From Language and To are left unmarked between the two
            ' marked-up language names.
            desc &= MarkUp(IIf(Len(Text) < 100, " " & Text, Len(Text) & " Characters"), SyntaxColor.Param1) & " From Language " & MarkUp(LanguageName(FromLang), SyntaxColor.Param2) & " To " & MarkUp(LanguageName(ToLang), SyntaxColor.Param2)

            If Len(AssignTo) > 0 Then desc &= MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor)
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
                x.Append(FromLang, "FromLang")
                x.Append(ToLang, "ToLang")
                x.Append(Text, "Text")
                x.Append(IsHTML, "IsHTML")
                x.Append(PreservePlainTextFormatting, "PreservePlainTextFormatting")
                x.Append(AssignTo, "AssignTo")
                x.Append(QUAROVIOTranslateUsername, "QUAROVIOTranslateUsername")
                ' AppendPassword here pairs with the Extract call that takes False, True in the
                ' setter, so both must change together.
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
                x.Extract(FromLang, "FromLang")
                x.Extract(ToLang, "ToLang")
                x.Extract(Text, "Text")
                x.Extract(IsHTML, "IsHTML")
                x.Extract(PreservePlainTextFormatting, "PreservePlainTextFormatting")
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
        ClassName = "Translate"
        ClassDesc = "Translate"
        ID = UniqueKey()
        Enabled = True
        ' Only the source language gets a default; ToLang starts as Nothing until it is set or
        ' loaded from XML.
        FromLang = "en"
    End Sub
End Class
