' Holds the settings for a wait-for-validation action: whether to send a request email and what it
' contains, how many minutes to wait, what to do on failure or timeout, and the confirmation page
' options. The settings are converted to and from XML through clsXML, with SurveyFieldsXML and
' Condition stored as nested XML. ActionDescription resolves TimeOutPassTo to a trigger name by
' scanning every account's triggers, then describes the timeout action chosen by TimeOutAction.
Imports System.ServiceModel

Public Class clsActionValidation
  Public ID As String
  Public ClassName As String
  Public ClassDesc As String
  Public Enabled As Boolean

  Public Condition As String
  Public SendEmail As Boolean
  Public MessageText As String
  Public SendTo As String
  Public FromAddress As String
  Public Subject As String

  Public MaxWaitFor As Integer            'Number of minutes it will be actively waiting for.
  ''' <summary>
  ''' The codes 0 to 3 are spelled out in ActionDescription; code 3 uses TimeOutPassTo.
  ''' </summary>
  Public TimeOutAction As Int16
  ''' <summary>
  ''' Holds a trigger ID, compared against TriggerID when the description is built.
  ''' </summary>
  Public TimeOutPassTo As String

  Public ConfirmationHTML As String
  Public ShowYesNoButtons As Boolean
  Public SurveyFieldsXML As String

  Public Property XML As String
    Get
      Try
        Dim ret As New clsXML
        ret.Append(ClassName, "Class")
        ret.Append(ID, "ID")
        ret.Append(Enabled, "Enabled")
        ret.Append(SendEmail, "SendEmail")
        ret.Append(MessageText, "MessageText")
        ret.Append(FromAddress, "FromAddress")
        ret.Append(SendTo, "SendTo")
        ret.Append(Subject, "Subject")
        ret.Append(MaxWaitFor, "MaxWaitFor")
        ret.Append(TimeOutAction, "TimeOutAction")
        ret.Append(TimeOutPassTo, "TimeOutPassTo")
        ret.Append(ShowYesNoButtons, "ShowYesNoButtons")
        ret.Append(ConfirmationHTML, "ConfirmationHTML")
        ' Survey fields are kept as an XML fragment and read back with the True flag in the
        ' setter.
        ret.AppendXML(SurveyFieldsXML, "SurveyFieldsXML")
        ret.AppendXML(Condition, "Condition")
        Return ret.GetXML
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
        xml.Extract(SendEmail, "SendEmail")
        xml.Extract(MessageText, "MessageText")
        xml.Extract(FromAddress, "FromAddress")
        xml.Extract(SendTo, "SendTo")
        xml.Extract(Subject, "Subject")
        xml.Extract(MaxWaitFor, "MaxWaitFor")
        xml.Extract(TimeOutAction, "TimeOutAction")
        xml.Extract(TimeOutPassTo, "TimeOutPassTo")
        xml.Extract(ShowYesNoButtons, "ShowYesNoButtons")
        xml.Extract(ConfirmationHTML, "ConfirmationHTML")
        xml.Extract(SurveyFieldsXML, "SurveyFieldsXML", True)
        xml.Extract(Condition, "Condition", True)
      Catch ex As Exception
        SystemError(ClassName & ".setXML", "")
      End Try
    End Set
  End Property

  Public ReadOnly Property ActionDescription As String
    Get
      Try
        Dim text As String
        Dim triggername As String = ""
        Dim timeoutactiontext As String = ""
        If Len(TimeOutPassTo) > 0 Then
          Dim accountIndex As Integer, triggerIndex As Integer
          ' Both collections are indexed from 1. Exit For leaves only the inner loop, so the scan
          ' continues through later accounts, and a later match would replace the name.
          For accountIndex = 1 To Accounts.Count
            For triggerIndex = 1 To Accounts(accountIndex).Triggers.Count
              If Accounts(accountIndex).Triggers(triggerIndex).TriggerID = TimeOutPassTo Then
                triggername = Accounts(accountIndex).Triggers(triggerIndex).Name
                Exit For
              End If
            Next
          Next
        End If
        text = MarkupClassDesc(ClassDesc, Condition)
        If SendEmail = True Then
          text = text & " Validation Request Email To " & MarkUp(SendTo, SyntaxColor.Param1)
          text = text & " " & MarkUp("""" & Subject & """", SyntaxColor.Param2)
        End If
        ' A TimeOutAction outside 0 to 3 leaves the action text empty.
        Select Case TimeOutAction
          Case 0
            timeoutactiontext = "Stop Processing & Save Message"
          Case 1
            timeoutactiontext = "Process Remaining Actions & Save Message"
          Case 2
            timeoutactiontext = "Stop Processing & Drop Message"
          Case 3
            timeoutactiontext = "Pass To Trigger " & triggername
        End Select
        text = text & " On Fail Or Timout " & MarkUp(timeoutactiontext, SyntaxColor.Param3)
        text = text & "</TextBlock>"
        Return text
      Catch ex As Exception
        ' On any error the description is logged and comes back empty, not partial.
        SystemError("clsActionValidation.ActionDescription", "")
        Return ""
      End Try
    End Get
  End Property


  Sub New()
    ClassName = "Validation"
    ClassDesc = "Wait For Validation"
    Me.ID = UniqueKey()
    Enabled = True
    ' Per the field's comment this is minutes, so the default wait is 2880 / 60 = 48 hours.
    MaxWaitFor = 2880
    ShowYesNoButtons = True
  End Sub
End Class
