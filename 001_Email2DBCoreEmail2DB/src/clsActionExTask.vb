' Holds the settings for an action that creates an Exchange task. The fields are the server URL
' and credentials, subject, body, owner, start and due dates, recurrence, priority, status,
' reminder, time zone and an optional condition. ActionDescription shows only the subject and
' server URL. The XML property writes every field as a named element behind a leading "Class"
' element, and its setter reads each one back by the same name. Each new instance gets an ID from
' Core.UniqueKey, which a later XML assignment replaces with the saved ID.
Imports Chilkat

Public Class clsActionExTask
    Public ID As String
    Public ClassName As String = "ExchangeTask"
    Public ClassDesc As String = "Create Exchange Task"
    Public Enabled As Boolean = True
    Public Condition As String
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String
    Public Subject As String
    Public Body As String
    Public Owner As String
    ''' <summary>
    ''' Set to the current date when the object is constructed, as four-digit year, two-digit month
    ''' and two-digit day. Because "-" is a literal in a custom format, the hyphens do not vary with
    ''' culture.
    ''' </summary>
    Public StartDate As String = Today.ToString("yyyy-MM-dd")
    Public DueDate As String
    Public IsRecurring As Boolean
    Public Recurrence As String
    ''' <summary>
    ''' A new task starts with Priority 1 and Status 0, and both are stored in the XML as Int16
    ''' numbers.
    ''' </summary>
    Public Priority As Int16 = 1
    Public Status As Int16
    Public ReminderSet As Boolean
    ''' <summary>
    ''' ReminderDue is serialized independently of the ReminderSet flag, so a due value is saved and
    ''' restored even when ReminderSet is False.
    ''' </summary>
    Public ReminderDue As String
    Public TimeZone As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strReturn As String = Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(Subject, Core.SyntaxColor.Param1, False) &
            " On " & Core.MarkUp(EWSUrl, Core.SyntaxColor.Param3, False)


            strReturn &= "</TextBlock>"
            Return strReturn
        End Get
    End Property

    Public Sub New()
        ID = Core.UniqueKey()
    End Sub

    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Enabled, "Enabled")
                oXML.Append(EWSUrl, "EWSUrl")
                oXML.Append(EWSUsername, "EWSUsername")
                oXML.AppendPassword(EWSPassword, "EWSPassword")
                oXML.Append(Subject, "Subject")
                oXML.Append(Body, "Body")
                oXML.Append(Owner, "Owner")
                oXML.Append(StartDate, "StartDate")
                oXML.Append(DueDate, "DueDate")
                oXML.Append(IsRecurring, "IsRecurring")
                oXML.Append(Recurrence, "Recurrence")
                oXML.Append(Priority, "Priority")
                oXML.Append(Status, "Status")
                oXML.Append(ReminderSet, "ReminderSet")
                oXML.Append(ReminderDue, "ReminderDue")
                oXML.Append(TimeZone, "TimeZone")
                ' Unlike the plain fields, Condition is written with AppendXML and read back with
                ' the extra True flag in the setter, so the two calls must match.
                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML()
            Catch
                Core.SystemError(ClassName & ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                Dim oXML As New clsXML
                oXML.XML = value
                oXML.Extract(ID, "ID")
                oXML.Extract(Enabled, "Enabled")
                oXML.Extract(EWSUrl, "EWSUrl")
                oXML.Extract(EWSUsername, "EWSUsername")
                oXML.Extract(EWSPassword, "EWSPassword", False, True)
                oXML.Extract(Subject, "Subject")
                oXML.Extract(Body, "Body")
                oXML.Extract(Owner, "Owner")
                oXML.Extract(StartDate, "StartDate")
                oXML.Extract(DueDate, "DueDate")
                oXML.Extract(IsRecurring, "IsRecurring")
                oXML.Extract(Recurrence, "Recurrence")
                oXML.Extract(Priority, "Priority")
                oXML.Extract(Status, "Status")
                oXML.Extract(ReminderSet, "ReminderSet")
                oXML.Extract(ReminderDue, "ReminderDue")
                oXML.Extract(TimeZone, "TimeZone")
                oXML.Extract(Condition, "Condition", True)

            Catch
                Core.SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

End Class
