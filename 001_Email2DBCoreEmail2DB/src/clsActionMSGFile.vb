' Holds the settings of an action that builds an Outlook MSG file and saves it to a folder. The
' message comes either from the incoming message or is composed from its own addresses, subject,
' body, HTML and attachments. ActionDescription turns these settings into a one-line coloured
' summary, and the XML property stores and restores every field by tag name through clsXML. New
' instances receive a key from UniqueKey and start enabled.
Imports System.Xml


Public Class clsActionMSGFile
    Public ID As String 'unique key
    ''' <summary>
    ''' ClassName is a plain field that is written under Class but not read back, so a loaded action
    ''' keeps MessageFile.
    ''' </summary>
    Public ClassName As String = "MessageFile" 'action class name
    Public ClassDesc As String = "Create An Outlook MSG File" 'formatted action class identifier
    Public Enabled As Boolean 'is block enabled
    Public Condition As String 'condition check for con records to start other actions

    Public SaveTo As String 'folder to save to
    Public FileName As String
    Public MakeUnique As Boolean
    Public Overwrite As Boolean
    ''' <summary>
    ''' When AssignTo is non-empty, the summary adds an Assign To note with its value.
    ''' </summary>
    Public AssignTo As String

    ''' <summary>
    ''' When True, the summary shows Incoming Message in place of the To address and subject; the
    ''' composed-message fields are still saved and loaded either way.
    ''' </summary>
    Public UseIncomingMessage As Boolean 'use incoming well formed message to save

    Public From As String
    Public SendTo As String
    Public CC As String
    Public BCC As String

    Public Importance As Int16
    Public Sensitivity As Int16
    Public Subject As String

    Public Body As String
    Public HTML As Boolean
    Public HTMLText As String
    Public HTMLEmbed As Boolean
    Public Attachments As String
    Public AttachmentsIncoming As Boolean
    Public AttachmentsIncomingInline As Boolean

    Public CustomHeaders As String

    Public Sub New()
        ID = UniqueKey()
        Enabled = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            ' A failing step is skipped, and the later parts of the summary are still appended.
            On Error Resume Next
            ActionDescription = MarkupClassDesc(Me.ClassDesc, Condition)
            If UseIncomingMessage = False Then
                ActionDescription = ActionDescription + " To " + MarkUp(SendTo, SyntaxColor.Param1, False)
                ActionDescription = ActionDescription + " " + MarkUp("""" + Subject + """", SyntaxColor.Param2, False)
            Else
                ActionDescription = ActionDescription + MarkUp(" Incoming Message", SyntaxColor.Param1, False)
            End If
            ' Options are appended in a fixed order: Overwrite, then Make Unique, then Assign To.
            ' SaveTo "C:\Out", FileName "a.msg", MakeUnique True and an empty AssignTo read as
            ' "Save To C:\Out a.msg (Make Unique)" in the marked-up colours. IIf evaluates every
            ' MarkUp call, even for options that are off.
            ActionDescription = ActionDescription + " Save To " + MarkUp(SaveTo + " " + FileName, SyntaxColor.Param1, False) & IIf(Overwrite = True, MarkUp("(Overwrite)", SyntaxColor.Param3, False), "") & IIf(MakeUnique = True, MarkUp(" (Make Unique)", SyntaxColor.Param3, False), "") & IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " + AssignTo + ")", SyntaxColor.AssignToColor, False), "")
            ' Only the closing tag is added, so the opening TextBlock has to come from the text
            ' that starts the summary.
            ActionDescription = ActionDescription + "</TextBlock>"
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim obj As New clsXML

                ' There are no HTMLFile, schedule, route or non-delivery fields here. The setter
                ' matches tags by name, so the two lists must change together.
                obj.Append(ClassName, "Class")
                obj.Append(ID, "ID")
                obj.Append(Enabled, "Enabled")
                obj.Append(UseIncomingMessage, "UseIncomingMessage")
                obj.Append(SaveTo, "SaveTo")
                obj.Append(FileName, "FileName")
                obj.Append(MakeUnique, "MakeUnique")
                obj.Append(Overwrite, "Overwrite")
                obj.Append(AssignTo, "AssignTo")
                obj.Append(Attachments, "Attachments")
                obj.Append(AttachmentsIncoming, "AttachmentsIncoming")
                obj.Append(AttachmentsIncomingInline, "AttachmentsIncomingInline")
                obj.Append(BCC, "BCC")
                obj.Append(Body, "Body")
                obj.Append(CC, "CC")
                obj.Append(From, "From")
                obj.Append(HTML, "HTML")
                obj.Append(HTMLText, "HTMLText")
                obj.Append(Importance, "Importance")
                obj.Append(SendTo, "SendTo")
                obj.Append(Sensitivity, "Sensitivity")
                obj.Append(Subject, "Subject")
                obj.Append(HTMLEmbed, "HTMLEmbed")
                obj.Append(CustomHeaders, "CustomHeaders")
                ' Condition is the one field written with AppendXML and read back with the third
                ' Extract argument set to True.
                obj.AppendXML(Me.Condition, "Condition")

                Return obj.GetXML
            Catch
                ' A failure is reported and an empty string is returned instead of partial XML.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)
            Try
                Dim obj As New clsXML

                ' Class is not read back, so ClassName stays MessageFile.
                obj.XML = Value
                obj.Extract(ID, "ID", False, False)
                obj.Extract(Enabled, "Enabled", False, False)
                obj.Extract(UseIncomingMessage, "UseIncomingMessage", False, False)
                obj.Extract(SaveTo, "SaveTo", False, False)
                obj.Extract(FileName, "FileName", False, False)
                obj.Extract(MakeUnique, "MakeUnique", False, False)
                obj.Extract(Overwrite, "Overwrite", False, False)
                obj.Extract(AssignTo, "AssignTo", False, False)
                obj.Extract(Attachments, "Attachments", False, False)
                obj.Extract(AttachmentsIncoming, "AttachmentsIncoming", False, False)
                obj.Extract(AttachmentsIncomingInline, "AttachmentsIncomingInline", False, False)
                obj.Extract(BCC, "BCC", False, False)
                obj.Extract(Body, "Body", False, False)
                obj.Extract(CC, "CC", False, False)
                obj.Extract(From, "From", False, False)
                obj.Extract(HTML, "HTML", False, False)
                obj.Extract(HTMLText, "HTMLText", False, False)
                obj.Extract(Importance, "Importance", False, False)
                obj.Extract(SendTo, "SendTo", False, False)
                obj.Extract(Sensitivity, "Sensitivity", False, False)
                obj.Extract(Subject, "Subject", False, False)
                obj.Extract(HTMLEmbed, "HTMLEmbed", False, False)
                obj.Extract(CustomHeaders, "CustomHeaders", False, False)
                obj.Extract(Me.Condition, "Condition", True, False)
            Catch
                ' Fields extracted before a failure keep their loaded values, and the rest keep
                ' what they had.
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property
End Class
