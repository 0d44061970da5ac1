''' <summary>
''' Describes an action that hands a text value to another trigger, named by TriggerID.
''' ActionDescription turns that ID into a trigger name by searching the triggers of every account
''' in Core.Accounts. The XML property writes the fields out and reads them back under the same tag
''' names. The constructor gives each new action its own key and enables it.
''' </summary>
Public Class clsActionPassTo

#Region "Standard 3.2 Action Class Properities"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim x As Integer
            Dim xt As Integer
            Dim TriggerName As String = ""

            ' A failing statement in the lookup or markup is passed over, so no error ever reaches
            ' the caller of this property.
            On Error Resume Next

            If Len(Me.TriggerID) > 0 Then
                ' Account and trigger collections are walked from index 1. Exit For leaves only
                ' the inner loop, so later accounts are still searched, and if two triggers share
                ' the ID, the last match sets TriggerName.
                For x = 1 To Core.Accounts.Count
                    For xt = 1 To Core.Accounts(x).Triggers.Count
                        If Me.TriggerID = Core.Accounts(x).Triggers(xt).TriggerID Then
                            TriggerName = Core.Accounts(x).Triggers(xt).Name
                            Exit For
                        End If
                    Next
                Next
            End If

            ' When no name was found, the raw TriggerID is shown. The value is quoted only while
            ' it is shorter than 100 characters, with CR/LF pairs turned into spaces; a
            ' 150-character value, for example, adds no quote at all.
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition) & " To " & Core.MarkUp(IIf(Len(TriggerName) > 0, TriggerName, Me.TriggerID), Core.SyntaxColor.Param1, False) & IIf(Len(Me.Value) < 100, Core.MarkUp(" """ & Replace(Me.Value, vbCrLf, " ") & """", Core.SyntaxColor.Param2, False), "")
            ActionDescription &= "</TextBlock>"
        End Get
    End Property
#End Region

#Region "Class Specific Properities"
    Public TriggerID As String
    Public Value As String
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.TriggerID, "TriggerID")
                oXML.Append(Me.Value, "Value")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                Core.SystemError(Me.ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal xmlValue As String)
            Try

                Dim oXML As New clsXML
                oXML.XML = xmlValue

                oXML.Extract(Me.ID, "ID", False, False)
                oXML.Extract(Me.Enabled, "Enabled", False, False)
                oXML.Extract(Me.TriggerID, "TriggerID", False, False)
                oXML.Extract(Me.Value, "Value", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)

            Catch
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region

    Public Sub New()
        Me.ClassName = "PassTo"
        Me.ClassDesc = "Pass Value To Trigger"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
    End Sub

End Class
