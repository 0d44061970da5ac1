''' <summary>
''' Holds the settings of a single send-SMS action and turns them into two forms: a marked-up
''' one-line description for display, and an XML string for storage. ActionDescription builds the
''' description from the class description, condition, recipient, subject and schedule. The XML
''' getter writes every setting under a fixed tag name. The setter restores the fields in place from
''' such a string, so the tag names on both sides must match. New gives each instance a fresh ID
''' from UniqueKey and starts it enabled.
''' </summary>
Public Class clsActionSMS
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public From As String
    Public SendTo As String
    Public Subject As String
    Public Body As String
    Public ScheduleSend As Boolean
    Public ScheduleOn As DateTime
    Public SchedulePeriod As Short
    Public ScheduleInterval As Integer
    Public ScheduleDeDup As Boolean

    Public SendViaSNPP As Boolean
    Public SNPPServer As String
    Public SNPPLoginID As String
    Public SNPPAssignReplyTo As String

    ReadOnly Property ActionDescription() As String
        Get
            ' With On Error Resume Next a failing step is skipped and the remaining ones still
            ' run, so the description can come back partial instead of raising an error.
            On Error Resume Next
            Dim desc As String = MarkupClassDesc(ClassDesc, Condition)
            desc &= " To " & MarkUp(SendTo, SyntaxColor.Param1)
            ' An empty or unset Subject adds nothing but the leading space; otherwise the subject
            ' is wrapped in double quotes, so Hello shows as "Hello".
            desc &= " " & MarkUp(IIf(Len(Subject) > 0, """" & Subject & """", ""), SyntaxColor.Param2)
            If ScheduleSend = True Then
                ' A positive interval takes priority over the fixed date: interval 30 with period
                ' 0 reads "(Scheduled For 30 Days Time)", and any other period value reads Minutes
                ' instead; an interval of 0 or less falls back to ScheduleOn's short date.
                If ScheduleInterval > 0 Then
                    desc &= " " & MarkUp("(Scheduled For " & ScheduleInterval & IIf(SchedulePeriod = 0, " Days", " Minutes") & " Time)", SyntaxColor.Param3)

                Else
                    desc &= " " & MarkUp("(Scheduled For " & ScheduleOn.ToShortDateString & ")", SyntaxColor.Param3)
                End If
            End If
            ' Closes the TextBlock the description is meant to sit in; the result is only balanced
            ' if MarkupClassDesc opens one.
            desc &= "</TextBlock>"
            Return desc
        End Get
    End Property

    Property XML() As String
        Get
            Try
                Dim x As New clsXML

                ' The class name is written under the Class tag, but the setter never reads it
                ' back, so ClassName stays as New set it.
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(Body, "Body")
                x.Append(From, "From")

                x.Append(SchedulePeriod, "SchedulePeriod")
                x.Append(ScheduleInterval, "ScheduleInterval")
                x.Append(ScheduleDeDup, "ScheduleDeDup")
                x.Append(ScheduleOn, "ScheduleOn")
                x.Append(ScheduleSend, "ScheduleSend")
                x.Append(SendTo, "SendTo")
                x.Append(Subject, "Subject")
                x.Append(SendViaSNPP, "SendViaSNPP")
                x.Append(SNPPServer, "SNPPServer")
                x.Append(SNPPLoginID, "SNPPLoginID")
                x.Append(SNPPAssignReplyTo, "SNPPAssignReplyTo")

                ' Condition goes through AppendXML rather than Append, and the setter reads it
                ' with the extra True argument, so these two calls must change together.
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
                x.Extract(Body, "Body")
                x.Extract(From, "From")

                x.Extract(SchedulePeriod, "SchedulePeriod")
                x.Extract(ScheduleInterval, "ScheduleInterval")
                x.Extract(ScheduleDeDup, "ScheduleDeDup")
                x.Extract(ScheduleOn, "ScheduleOn")
                x.Extract(ScheduleSend, "ScheduleSend")
                x.Extract(SendTo, "SendTo")
                x.Extract(Subject, "Subject")
                x.Extract(SendViaSNPP, "SendViaSNPP")
                x.Extract(SNPPServer, "SNPPServer")
                x.Extract(SNPPLoginID, "SNPPLoginID")
                x.Extract(SNPPAssignReplyTo, "SNPPAssignReplyTo")

                x.Extract(Condition, "Condition", True)
            Catch
                SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

    Public Sub New()
        ClassName = "SMS"
        ClassDesc = "Send SMS Message"
        ID = UniqueKey()
        Enabled = True
    End Sub
End Class
