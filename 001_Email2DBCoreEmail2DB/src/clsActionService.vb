''' <summary>
''' Holds the settings of an action that controls a Windows service and converts them to and from
''' XML. The constructor sets the class name, a fresh ID and Enabled. ActionDescription turns the
''' numeric control choice into a coloured verb after the service name. The XML getter and setter
''' save and restore the service name, control choice, custom code, status target and condition
''' under matching tags.
''' </summary>
Public Class clsActionService
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ControlServiceName As String
    Public ControlServiceControl As Short
    Public ControlServiceControlCode As Short
    Public AssignServiceStatusTo As String

    Sub New()
        ClassName = "Service"
        ClassDesc = "Control A Windows Service"
        ID = Core.UniqueKey
        Enabled = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String

            str = MarkupClassDesc(ClassDesc, Condition)
            ' The name markup is added even when empty, but the verb below appears only when a
            ' name is set.
            str = str & MarkUp(ControlServiceName, SyntaxColor.Param1, False)

            If Len(ControlServiceName) > 0 Then

                ' Values 0 to 6 map to verbs and any other value adds none; Stop and Pause use
                ' Param3, the rest Param2. Example: 5 with code 130 gives " [Send Control 130]".
                Select Case ControlServiceControl

                    Case 0 : str = str & MarkUp(" [Start]", SyntaxColor.Param2, False)
                    Case 1 : str = str & MarkUp(" [Stop]", SyntaxColor.Param3, False)
                    Case 2 : str = str & MarkUp(" [Pause]", SyntaxColor.Param3, False)
                    Case 3 : str = str & MarkUp(" [Continue]", SyntaxColor.Param2, False)
                    Case 4 : str = str & MarkUp(" [Restart]", SyntaxColor.Param2, False)
                    Case 5 : str = str & MarkUp(" [Send Control " & ControlServiceControlCode & "]", SyntaxColor.Param2, False)
                    Case 6 : str = str & MarkUp(" [Get Status]", SyntaxColor.Param2, False)

                End Select

            End If

            ' The status target note is appended whenever a field name is set, independent of the
            ' chosen control.
            str = str & IIf(Len(AssignServiceStatusTo) > 0, MarkUp(" (Assign Status To " & AssignServiceStatusTo & ")", SyntaxColor.AssignToColor, False), "")

            Return str & "</TextBlock>"
        End Get
    End Property

    Public Property XML As String
        Get
            Try
                Dim tXML As New clsXML

                tXML.Append(ClassName, "Class")
                tXML.Append(ID, "ID")
                tXML.Append(Enabled, "Enabled")
                tXML.Append(ControlServiceControl, "ControlServiceControl")
                ' ControlServiceControlCode is stored under the tag "ControlServiceCode", and the
                ' setter reads that same tag, so both sides must change together.
                tXML.Append(ControlServiceControlCode, "ControlServiceCode")
                tXML.Append(ControlServiceName, "ControlServiceName")
                tXML.Append(AssignServiceStatusTo, "AssignServiceStatusTo")
                tXML.AppendXML(Condition, "Condition")

                Return tXML.GetXML
            Catch
                ' Any failure is reported and an empty string is returned instead of partial XML.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)

            Try
                Dim tXML As New clsXML

                tXML.XML = Value

                ' Fields are read by the tags the getter writes; ClassName is not read back and
                ' keeps its constructor value.
                tXML.Extract(ID, "ID", False, False)
                tXML.Extract(Enabled, "Enabled", False, False)
                tXML.Extract(ControlServiceControl, "ControlServiceControl", False, False)
                tXML.Extract(ControlServiceControlCode, "ControlServiceCode", False, False)
                tXML.Extract(ControlServiceName, "ControlServiceName", False, False)
                tXML.Extract(AssignServiceStatusTo, "AssignServiceStatusTo", False, False)
                tXML.Extract(Condition, "Condition", True, False)
            Catch
                SystemError(ClassName & ".setXML", "")
            End Try

        End Set
    End Property

End Class
