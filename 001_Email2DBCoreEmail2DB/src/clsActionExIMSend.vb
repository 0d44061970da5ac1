''' <summary>
''' Holds an action that sends a message, with optional attachments, to Lync users, together with an
''' optional schedule, and exposes it as markup text and as XML. Unlike the Exchange actions, it
''' keeps no EWS URL or credentials. ActionDescription reads the schedule fields only when
''' ScheduleSend is True, while the XML getter and setter carry all of them regardless.
''' </summary>
Public Class clsActionExIMSend

    'Core Settings
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    'Settings
    Public GroupName As String
    Public SendTo As String
    Public Message As String
    Public Attachments As String
    Public AttachmentsIncoming As Boolean

    'Schedule
    Public ScheduleSend As Boolean
    Public ScheduleOn As Date
    Public SchedulePeriod As Integer
    Public ScheduleInterval As Long
    Public ScheduleDeDup As Boolean

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim a As String

            a = Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(SendTo, Core.SyntaxColor.Param1)
            If AttachmentsIncoming = True Then
                a = a & " " & Core.MarkUp("(Include Incoming Attachments)", Core.SyntaxColor.Param2)
            End If

            If ScheduleSend = True Then
                ' The interval takes precedence over the date. With ScheduleInterval 5 and
                ' SchedulePeriod 0 the text is "(Scheduled For 5 Days Time)", and any non-zero
                ' SchedulePeriod gives "5 Minutes Time" instead. With an interval of 0 or less,
                ' the date is shown in the short date format.
                If ScheduleInterval > 0 Then
                    a = a & " " & Core.MarkUp("(Scheduled For " & ScheduleInterval & IIf(SchedulePeriod = 0, " Days", " Minutes") & " Time)", Core.SyntaxColor.Param3)
                Else
                    a = a & " " & Core.MarkUp("(Scheduled For " & Format(ScheduleOn, "Short Date") & ")", Core.SyntaxColor.Param3)
                End If
            End If

            a = a & "</TextBlock>"

            Return a
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim oxml As New clsXML

                oxml.Append(ClassName, "Class")
                oxml.Append(ID, "ID")
                oxml.Append(Enabled, "Enabled")
                oxml.Append(GroupName, "GroupName")
                oxml.Append(SendTo, "SendTo")
                oxml.Append(Message, "Message")
                oxml.Append(Attachments, "Attachments")
                oxml.Append(AttachmentsIncoming, "AttachmentsIncoming")

                ' The schedule fields are written even when ScheduleSend is False, so a reloaded
                ' action keeps its last schedule.
                oxml.Append(SchedulePeriod, "SchedulePeriod")
                oxml.Append(ScheduleInterval, "ScheduleInterval")
                oxml.Append(ScheduleDeDup, "ScheduleDeDup")
                oxml.Append(ScheduleOn, "ScheduleOn")
                oxml.Append(ScheduleSend, "ScheduleSend")

                oxml.AppendXML(Condition, "Condition")

                Return oxml.GetXML()

            Catch
                Call Core.SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(value As String)

            Try
                Dim x As New clsXML

                x.XML = value

                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(GroupName, "GroupName")
                x.Extract(SendTo, "SendTo")
                x.Extract(Message, "Message")
                x.Extract(Attachments, "Attachments")
                x.Extract(AttachmentsIncoming, "AttachmentsIncoming")

                x.Extract(SchedulePeriod, "SchedulePeriod")
                x.Extract(ScheduleInterval, "ScheduleInterval")
                x.Extract(ScheduleDeDup, "ScheduleDeDup")
                x.Extract(ScheduleOn, "ScheduleOn")
                x.Extract(ScheduleSend, "ScheduleSend")

                ' Condition is read with the extra True flag, which matches the AppendXML call
                ' used to write it.
                x.Extract(Condition, "Condition", True)

            Catch
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set

    End Property

    Public Sub New()
        ClassName = "ExchangeIMSend"
        ClassDesc = "Send Message To Lync Users"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
