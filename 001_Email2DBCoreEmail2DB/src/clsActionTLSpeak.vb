' Holds the settings for a speak-text action, which are the text, the target language, an
' assignment target, a format code and login details, and converts them to and from an XML string
' through clsXML. The XML getter writes a Class tag first, but the setter never reads it back.
' ClassName and ClassDesc therefore always come from the constructor. ActionDescription builds a
' marked-up display line that ends with a closing TextBlock tag.
Imports System.ServiceModel


Public Class clsActionTLSpeak

  Public ID As String
  Public ClassName As String
  Public ClassDesc As String
  Public Enabled As Boolean
  Public Condition As String


  Public ToLang As String
  Public Text As String
  Public AssignTo As String
  Public Format As Int16
  Public PSLTranslateUsername As String
  Public PSLTranslatePassword As String

  Public Property XML As String
    Get
      Try
        Dim oXML As New clsXML
        oXML.Append(ClassName, "Class")
        oXML.Append(ID, "ID")
        oXML.Append(Enabled, "Enabled")
        oXML.Append(ToLang, "ToLang")
        oXML.Append(Text, "Text")
        oXML.Append(AssignTo, "AssignTo")
        oXML.Append(Format, "Format")
        oXML.Append(PSLTranslateUsername, "PSLTranslateUsername")
        ' The password is written with AppendPassword, so the matching Extract call in the setter
        ' passes its fourth argument as True; change both together.
        oXML.AppendPassword(PSLTranslatePassword, "PSLTranslatePassword")
        oXML.AppendXML(Condition, "Condition")
        Return oXML.GetXML
      Catch ex As Exception
        SystemError(ClassName & ".getXML", "")
        Return ""
      End Try
    End Get
    Set(ByVal Value As String)
      Try
        Dim xml As New clsXML
        xml.XML = Value
        xml.Extract(ID, "ID")
        xml.Extract(Enabled, "Enabled")
        xml.Extract(ToLang, "ToLang")
        xml.Extract(Text, "Text")
        xml.Extract(AssignTo, "AssignTo")
        xml.Extract(Format, "Format")
        xml.Extract(PSLTranslateUsername, "PSLTranslateUsername")
        xml.Extract(PSLTranslatePassword, "PSLTranslatePassword", False, True)
        ' The True flag reads Condition as nested XML, which matches the AppendXML call in the
        ' getter.
        xml.Extract(Condition, "Condition", True)
      Catch ex As Exception
        SystemError(ClassName & ".setXML", "")
      End Try
    End Set
  End Property

  Public ReadOnly Property ActionDescription As String
    Get
      Dim desc As String
      desc = MarkupClassDesc(ClassDesc, Condition)
      ' Short text is shown in full. Text of 100 characters or more is replaced by its length, so
      ' 250 characters shows as "250 Characters".
      desc = desc & MarkUp(IIf(Len(Me.Text) < 100, " " & Me.Text, Len(Me.Text) & " Characters"), SyntaxColor.Param1)
      desc = desc & " In " & MarkUp(LanguageName(ToLang), SyntaxColor.Param2)
      If Len(AssignTo) > 0 Then
        desc = desc & MarkUp(" (Assign URL To " & AssignTo & ")", SyntaxColor.AssignToColor)
      End If
      ' MarkupClassDesc opens the TextBlock that this line closes.
      desc = desc & "</TextBlock>"
      Return desc
    End Get
  End Property


  Sub New()
    ClassName = "TranslateSpeak"
    ClassDesc = "Speak Text"
    ' Each new action gets a fresh key; the setter overwrites it when XML is loaded.
    ID = UniqueKey()
    Enabled = True
  End Sub
End Class
