' Holds the settings for a calendar appointment action, covering the event fields plus posting
' options (URL, user name, password, authentication code), and converts them to and from XML
' through clsXML. All dates and times are kept as strings. The constructor writes the two dates in
' yyyy-MM-dd form, and ActionDescription depends on that form when it compares them. The password
' goes through AppendPassword and the matching flagged Extract. Condition is stored as nested XML.
' As in the sibling action classes, the setter does not read back the Class tag.
Imports System.ServiceModel
Imports System.Xml

Public Class clsActionVCal
  Public ID As String
  Public ClassName As String
  Public ClassDesc As String
  Public Enabled As Boolean
  Public Condition As String
  Public Attendees As String
  Public Categories As String
  Public Classification As String
  Public Completed As String
  Public Description As String
  Public DisplayName As String
  Public EndDate As String
  Public EndTime As String
  Public EventType As String
  Public Location As String
  Public Organizer As String
  Public Priority As Int16
  Public Recurrence As String
  Public StartDate As String
  Public StartTime As String
  Public Status As String
  Public Summary As String
  Public TimeZone As String
  Public AllDayEvent As Boolean
  Public Sensitivity As Int16
  Public PostToURL As Boolean
  Public PostTo As String
  Public Username As String
  Public Password As String
  Public Authentication As Int16

  Public Property XML As String
    Get
      Try
        Dim oXML As New clsXML
        oXML.Append(ClassName, "Class")
        oXML.Append(ID, "ID")
        oXML.Append(Enabled, "Enabled")
        oXML.Append(PostToURL, "PostToURL")
        oXML.Append(PostTo, "PostTo")
        ' The tag is "UserName" while the field is Username; the setter uses the same tag.
        oXML.Append(Username, "UserName")
        ' This must stay paired with the Extract call in the setter that passes True as its fourth
        ' argument.
        oXML.AppendPassword(Password, "Password")
        oXML.Append(Authentication, "Authentication")

        oXML.Append(Attendees, "Attendees")
        oXML.Append(Categories, "Categories")
        oXML.Append(Classification, "Classification")
        oXML.Append(Completed, "Completed")
        oXML.Append(Description, "Description")
        oXML.Append(DisplayName, "DisplayName")
        oXML.Append(EndDate, "EndDate")
        oXML.Append(EndTime, "EndTime")
        oXML.Append(EventType, "EventType")
        oXML.Append(Location, "Location")
        oXML.Append(Organizer, "Organizer")
        oXML.Append(Priority, "Priority")
        oXML.Append(Recurrence, "Recurrence")
        oXML.Append(StartDate, "StartDate")
        oXML.Append(StartTime, "StartTime")
        oXML.Append(Status, "Status")
        oXML.Append(Summary, "Summary")
        oXML.Append(TimeZone, "TimeZone")
        oXML.Append(AllDayEvent, "AllDayEvent")
        oXML.Append(Sensitivity, "Sensitivity")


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
        xml.Extract(PostToURL, "PostToURL")
        xml.Extract(PostTo, "PostTo")
        xml.Extract(Username, "UserName")
        ' The fourth argument True matches the AppendPassword used in the getter.
        xml.Extract(Password, "Password", False, True)
        xml.Extract(Authentication, "Authentication")


        xml.Extract(Attendees, "Attendees")
        xml.Extract(Categories, "Categories")
        xml.Extract(Classification, "Classification")
        xml.Extract(Completed, "Completed")
        xml.Extract(Description, "Description")
        xml.Extract(DisplayName, "DisplayName")
        xml.Extract(EndDate, "EndDate")
        xml.Extract(EndTime, "EndTime")
        xml.Extract(EventType, "EventType")
        xml.Extract(Location, "Location")
        xml.Extract(Organizer, "Organizer")
        xml.Extract(Priority, "Priority")
        xml.Extract(Recurrence, "Recurrence")
        xml.Extract(StartDate, "StartDate")
        xml.Extract(StartTime, "StartTime")
        xml.Extract(Status, "Status")
        xml.Extract(Summary, "Summary")
        xml.Extract(TimeZone, "TimeZone")
        xml.Extract(AllDayEvent, "AllDayEvent")
        xml.Extract(Sensitivity, "Sensitivity")

        xml.Extract(Condition, "Condition", True)
      Catch ex As Exception
        SystemError(ClassName & ".setXML", "")
      End Try
    End Set
  End Property

  Public ReadOnly Property ActionDescription As String
    Get
      ' Any error, such as CDate failing on an empty or unparsable StartDate, is skipped rather
      ' than raised, so the description may come back partial.
      On Error Resume Next
      ActionDescription = MarkupClassDesc(ClassDesc, Condition) & MarkUp(Summary, SyntaxColor.Param1) & " "
      ' The start is shown only when StartDate parses to a date later than the DateSerial cutoff.
      If CDate(StartDate) > DateSerial(2000, 1, 1) Then
        ActionDescription = ActionDescription & MarkUp(StartDate & " " & StartTime, SyntaxColor.Param2)
      End If
      ' This compares strings, not dates. With the yyyy-MM-dd form from the constructor, string
      ' order follows calendar order, so an end date later than the start is shown and an equal
      ' one is not.
      If EndDate > StartDate Then
        ActionDescription = ActionDescription & " - " & MarkUp(EndDate & " " & EndTime, SyntaxColor.Param2)
      End If
      ActionDescription = ActionDescription & "</TextBlock>"
    End Get
  End Property

  Sub New()
    ClassName = "VCal"
    ClassDesc = "Send An Appointment"
    ID = UniqueKey()
    Enabled = True
    ' Both dates default to today, so a new action shows no end date until EndDate is moved later.
    StartDate = Today.ToString("yyyy-MM-dd")
    EndDate = Today.ToString("yyyy-MM-dd")
    Priority = 1
    ' TimeZone starts from the global setting and is saved per action after that.
    TimeZone = GlobalSettings.TimeZoneOffSet
    PostToURL = True
  End Sub
End Class
