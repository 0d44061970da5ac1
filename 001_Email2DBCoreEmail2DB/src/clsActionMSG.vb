' Holds the settings of a send-email action: addresses, subject, body or HTML content,
' attachments, optional scheduled sending, an optional sending route, non-delivery handling and
' custom headers. ActionDescription builds a one-line coloured summary of these settings, starting
' with the class title and condition passed to MarkupClassDesc. The XML property writes every
' field to clsXML tags and reads them back by the same tag names. The constructor gives each new
' action its own key from UniqueKey and enables it.
Imports System.Xml


Public Class clsActionMSG
    Public ID As String 'unique key
    ''' <summary>
    ''' ClassName is a plain field that is written under Class but never read back, so a loaded
    ''' action keeps Message.
    ''' </summary>
    Public ClassName As String = "Message" 'action class name
    Public ClassDesc As String = "Send An Email" 'formatted action class identifier
    Public Enabled As Boolean 'is block enabled
    Public Condition As String 'condition check for con records to start other actions

    Public From As String
    Public SendTo As String
    Public CC As String
    Public BCC As String
    Public Importance As Int16
    Public Sensitivity As Int16
    Public Subject As String
    Public ReadReceipt As Boolean
    Public DeliveryReceipt As Boolean

    Public Body As String
    Public HTML As Boolean
    Public HTMLText As String
    Public HTMLFile As String
    Public HTMLEmbed As Boolean
    Public Attachments As String
    Public AttachmentsIncoming As Boolean
    Public AttachmentsIncomingInline As Boolean

    Public ScheduleSend As Boolean
    Public ScheduleOn As Date
    ''' <summary>
    ''' SchedulePeriod picks the unit of ScheduleInterval in the summary: 0 means days and any other
    ''' value means minutes.
    ''' </summary>
    Public SchedulePeriod As Int16
    ''' <summary>
    ''' A positive interval gives a relative schedule; zero or less makes the summary show the fixed
    ''' ScheduleOn time instead.
    ''' </summary>
    Public ScheduleInterval As Integer
    Public ScheduleDeDup As Boolean

    ''' <summary>
    ''' SendVia is parsed as a flag character, one skipped character, then a name that ends at the
    ''' next "|". The route appears in the summary only when the flag is Y.
    ''' </summary>
    Public SendVia As String

    Public NDRSend As Int16
    Public NDRSendTo As String
    Public NDRPassTo As Boolean
    Public NDRPassToID As String

    Public CustomHeaders As String

    Public Sub New()
        ID = UniqueKey()
        Enabled = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            ' A failing step is skipped, and the remaining parts are still appended.
            On Error Resume Next

            ActionDescription = MarkupClassDesc(Me.ClassDesc, Condition)
            ActionDescription = ActionDescription + " To " + MarkUp(SendTo, SyntaxColor.Param1, False)
            ActionDescription = ActionDescription + " """ + MarkUp(Subject, SyntaxColor.Param2, False) + """"

            If ScheduleSend = True Then
                If ScheduleInterval > 0 Then
                    ' An interval of 3 with period 0 adds "(Scheduled For 3 Days Time)"; with
                    ' period 1 it would read "3 Minutes Time".
                    ActionDescription = ActionDescription + " " + MarkUp("(Scheduled For " & Me.ScheduleInterval & IIf(Me.SchedulePeriod = 0, " Days", " Minutes") & " Time)", SyntaxColor.Param3, False)
                Else
                    ' Only the time of day of ScheduleOn is shown, not its date.
                    ActionDescription = ActionDescription + " " + MarkUp("(Scheduled For " + Me.ScheduleOn.ToShortTimeString + ")", SyntaxColor.Param3, False)
                End If
            End If

            If Mid(Me.SendVia, 1, 1) = "Y" Then
                ' The search starts at position 3, past the flag and the skipped character. For
                ' "Y|Relay1|x" the "|" is found at 9, so Mid from 3 with length 6 yields "Relay1".
                Dim pos As Int16 = InStr(3, Me.SendVia, "|")
                ' If no later "|" exists, pos is 0 and the negative length raises an error; On
                ' Error Resume Next skips it, and no Via text is added.
                Dim strVia As String = Mid(SendVia, 3, pos - 3)
                ActionDescription = ActionDescription + " " + MarkUp("(Via " + strVia + ")", SyntaxColor.Param3, False)

            End If

            ' Only the closing tag is added here, so the opening TextBlock has to come from the
            ' text that starts the summary.
            ActionDescription = ActionDescription + "</TextBlock>"
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim obj As New clsXML

                ' Each field gets its own tag; the setter looks each one up by the same name, so
                ' renaming a tag on one side alone loses that field on load.
                obj.Append(ClassName, "Class")
                obj.Append(ID, "ID")
                obj.Append(Enabled, "Enabled")
                obj.Append(Attachments, "Attachments")
                obj.Append(AttachmentsIncoming, "AttachmentsIncoming")
                obj.Append(AttachmentsIncomingInline, "AttachmentsIncomingInline")
                obj.Append(BCC, "BCC")
                obj.Append(Body, "Body")
                obj.Append(CC, "CC")
                obj.Append(DeliveryReceipt, "DeliveryReceipt")
                obj.Append(From, "From")
                obj.Append(HTML, "HTML")
                obj.Append(HTMLFile, "HTMLFile")
                obj.Append(HTMLText, "HTMLText")
                obj.Append(Importance, "Importance")
                obj.Append(ReadReceipt, "ReadReceipt")
                obj.Append(SchedulePeriod, "SchedulePeriod")
                obj.Append(ScheduleInterval, "ScheduleInterval")
                obj.Append(ScheduleDeDup, "ScheduleDeDup")
                obj.Append(ScheduleOn, "ScheduleOn")
                obj.Append(ScheduleSend, "ScheduleSend")
                obj.Append(SendTo, "SendTo")
                obj.Append(Sensitivity, "Sensitivity")
                obj.Append(Subject, "Subject")
                obj.Append(HTMLEmbed, "HTMLEmbed")
                obj.Append(SendVia, "SendVia")
                obj.Append(NDRSend, "NDRSend")
                obj.Append(NDRSendTo, "NDRSendTo")
                obj.Append(NDRPassTo, "NDRPassTo")
                obj.Append(NDRPassToID, "NDRPassToID")
                obj.Append(CustomHeaders, "CustomHeaders")
                ' Condition goes through AppendXML, and its Extract below passes True as the third
                ' argument, unlike every other field.
                obj.AppendXML(Me.Condition, "Condition")

                Return obj.GetXML
            Catch
                ' A failure is reported and an empty string is returned, so no partial XML comes
                ' back.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim obj As New clsXML


                obj.XML = Value
                ' Class is skipped on load, so ClassName stays at its field default.
                obj.Extract(ID, "ID", False, False)
                obj.Extract(Enabled, "Enabled", False, False)
                obj.Extract(Attachments, "Attachments", False, False)
                obj.Extract(AttachmentsIncoming, "AttachmentsIncoming", False, False)
                obj.Extract(AttachmentsIncomingInline, "AttachmentsIncomingInline", False, False)
                obj.Extract(BCC, "BCC", False, False)
                obj.Extract(Body, "Body", False, False)
                obj.Extract(CC, "CC", False, False)
                obj.Extract(DeliveryReceipt, "DeliveryReceipt", False, False)
                obj.Extract(From, "From", False, False)
                obj.Extract(HTML, "HTML", False, False)
                obj.Extract(HTMLFile, "HTMLFile", False, False)
                obj.Extract(HTMLText, "HTMLText", False, False)
                obj.Extract(Importance, "Importance", False, False)
                obj.Extract(ReadReceipt, "ReadReceipt", False, False)
                obj.Extract(SchedulePeriod, "SchedulePeriod", False, False)
                obj.Extract(ScheduleInterval, "ScheduleInterval", False, False)
                obj.Extract(ScheduleDeDup, "ScheduleDeDup", False, False)
                obj.Extract(ScheduleOn, "ScheduleOn", False, False)
                obj.Extract(ScheduleSend, "ScheduleSend", False, False)
                obj.Extract(SendTo, "SendTo", False, False)
                obj.Extract(Sensitivity, "Sensitivity", False, False)
                obj.Extract(Subject, "Subject", False, False)
                obj.Extract(HTMLEmbed, "HTMLEmbed", False, False)
                obj.Extract(SendVia, "SendVia", False, False)
                obj.Extract(NDRSend, "NDRSend", False, False)
                obj.Extract(NDRSendTo, "NDRSendTo", False, False)
                obj.Extract(NDRPassTo, "NDRPassTo", False, False)
                obj.Extract(NDRPassToID, "NDRPassToID", False, False)
                obj.Extract(CustomHeaders, "CustomHeaders", False, False)
                obj.Extract(Me.Condition, "Condition", True, False)
            Catch
                ' Fields extracted before a failure keep their loaded values, and the later ones
                ' stay unchanged.
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property
End Class
