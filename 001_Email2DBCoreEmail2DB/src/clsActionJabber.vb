' Holds the settings of an XMPP instant-messaging action: server and login, an outgoing message
' with recipient, a presence state to set, and a presence query whose results can be assigned to a
' name or passed to another trigger. SetPresenceName turns the numeric presence code into text,
' and ActionDescription combines it with a trigger name found by searching Core.Accounts to build
' the markup line shown for the action. The XML property writes and reads every setting under
' matching tags so the action can be stored and restored.
Imports System.ComponentModel

Public Class clsActionJabber
    Public ID As String
    Public ClassName As String = "Jabber"
    Public ClassDesc As String = "Instant Messaging (XMPP)"
    Public Enabled As Boolean = True

    Public Condition As String

    Public Server As String = "jabber.org"
    Public Username As String
    Public Password As String
    Public MessageType As Short
    Public MessageSubject As String
    Public MessageText As String
    Public ToJabberID As String
    Public SetPresence As Boolean
    Public SetPresenceText As String
    ''' <summary>
    ''' Presence code read by SetPresenceName: 0 Invisible, 1 Online, 2 Away, 3 Extended Away, 4
    ''' Busy; any other value gets no name.
    ''' </summary>
    Public SetPresenceTo As Short
    Public ReadOnly Property SetPresenceName() As String
        Get
            ' With On Error Resume Next the property returns whatever s holds when a step fails;
            ' if SetPresenceText is Nothing its Length throws, the suffix is skipped and only the
            ' state name comes back.
            On Error Resume Next

            Dim s As String = ""

            Select Case SetPresenceTo
                Case 0 : s = "Invisible"
                Case 1 : s = "Online"
                Case 2 : s = "Away"
                Case 3 : s = "Extended Away"
                Case 4 : s = "Busy"
            End Select

            ' Example: SetPresenceTo 2 with SetPresenceText "lunch" gives "Away (lunch)"; with
            ' empty text the result is just "Away".
            If SetPresenceText.Length > 0 Then
                s = s & " (" & SetPresenceText & ")"
            End If

            SetPresenceName = s

        End Get
    End Property
    Public GetPresence As Boolean
    Public GetPresenceForID As String
    Public GetPresenceAssignTo As String
    ''' <summary>
    ''' Holds a TriggerID; ActionDescription turns it into the trigger's name by searching every
    ''' account.
    ''' </summary>
    Public GetPresencePassTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            On Error Resume Next

            Dim GetPresencePassToName As String = ""

            ' Scans each trigger of each account using 1-based indexes and does not stop at a
            ' match, so if several triggers share the ID the last one found supplies the name;
            ' with no match the name stays empty and the pass-to note is left out.
            For lCount As Integer = 1 To Core.Accounts.Count

                For lCount2 As Integer = 1 To Core.Accounts(lCount).Triggers.Count

                    If Core.Accounts(lCount).Triggers(lCount2).TriggerID = Me.GetPresencePassTo Then
                        GetPresencePassToName = Core.Accounts(lCount).Triggers(lCount2).Name
                    End If

                Next

            Next

            Dim s As String = Core.MarkupClassDesc(ClassDesc, Condition) & " " & Core.MarkUp(Server & " (" & Username & ")", Core.SyntaxColor.Param1)

            If ToJabberID.Length > 0 Then s = s & " Send Message To " & Core.MarkUp(ToJabberID, Core.SyntaxColor.Param2)
            If Me.SetPresence = True Then s = s & " Set Presence To " & Core.MarkUp(SetPresenceName, Core.SyntaxColor.Param2)

            If Me.GetPresence = True Then
                ' With no GetPresenceForID the target is shown as "All"; the assign-to note
                ' appears only when GetPresenceAssignTo has text.
                s = s & " Get Presence For " & Core.MarkUp(IIf(Len(GetPresenceForID) > 0, GetPresenceForID, "All"), Core.SyntaxColor.Param2) & _
                IIf(Len(GetPresenceAssignTo) > 0, Core.MarkUp(" (Assign To " & GetPresenceAssignTo & ")", Core.SyntaxColor.AssignToColor), "")

                If GetPresencePassToName.Length > 0 Then s = s & Core.MarkUp(" (Pass Presence Messages To Trigger " & GetPresencePassToName & ")", Core.SyntaxColor.Param3)

            End If

            ' Only the closing TextBlock tag is added here, so the element must have been opened
            ' by the text built before it.
            s = s & "</TextBlock>"

            Return s
        End Get
    End Property
    Public Property XML() As String
        Get

            Try

                Dim oXML As New clsXML

                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Enabled, "Enabled")

                ' Each tag written here must match the one the setter reads, or that saved value
                ' will not load back.
                oXML.Append(Server, "Server")
                oXML.Append(MessageType, "MessageType")
                oXML.Append(MessageText, "MessageText")
                oXML.Append(MessageSubject, "MessageSubject")
                oXML.Append(ToJabberID, "ToJabberID")
                oXML.Append(Username, "Username")
                ' Written with AppendPassword and read back by Extract with its fourth argument
                ' True; change the pair together.
                oXML.AppendPassword(Password, "Password")
                oXML.Append(SetPresence, "SetPresence")
                oXML.Append(SetPresenceTo, "SetPresenceTo")
                oXML.Append(SetPresenceText, "SetPresenceText")

                oXML.Append(GetPresence, "GetPresence")
                oXML.Append(GetPresenceForID, "GetPresenceForID")
                oXML.Append(GetPresenceAssignTo, "GetPresenceAssignTo")

                oXML.Append(GetPresencePassTo, "GetPresencePassTo")

                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML


            Catch ex As Exception
                ' On failure the error is reported and an empty string is returned instead of a
                ' partial document.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim oXML As New clsXML
                oXML.XML = Value

                ' Values are read in the order listed; if one throws, earlier fields keep their
                ' new values and later ones keep their old ones.
                oXML.Extract(ID, "ID")
                oXML.Extract(Enabled, "Enabled")

                oXML.Extract(Server, "Server")
                oXML.Extract(MessageType, "MessageType")
                oXML.Extract(MessageText, "MessageText")
                oXML.Extract(MessageSubject, "MessageSubject")
                oXML.Extract(ToJabberID, "ToJabberID")
                oXML.Extract(Username, "Username")
                oXML.Extract(Password, "Password", False, True)
                oXML.Extract(SetPresence, "SetPresence")
                oXML.Extract(SetPresenceTo, "SetPresenceTo")
                oXML.Extract(SetPresenceText, "SetPresenceText")

                oXML.Extract(GetPresence, "GetPresence")
                oXML.Extract(GetPresenceForID, "GetPresenceForID")
                oXML.Extract(GetPresenceAssignTo, "GetPresenceAssignTo")

                oXML.Extract(GetPresencePassTo, "GetPresencePassTo")

                oXML.Extract(Condition, "Condition", True)

            Catch ex As Exception
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ' A fresh key for every new instance; loading XML afterwards reads the saved ID over it.
        Me.ID = Core.UniqueKey()
    End Sub
End Class
