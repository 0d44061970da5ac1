''' <summary>
''' Holds the settings of an action that sends data over TCP to a host and port, optionally waiting
''' for a reply and assigning it to a name. ActionDescription renders these settings as one
''' marked-up line. The XML property round-trips them through clsXML under fixed tag names. New sets
''' the class name, a default TimeOut of 5, a fresh ID and Enabled.
''' </summary>
Public Class clsActionSocketSend
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public Host As String
    Public Port As String
    Public TimeOut As Short
    Public DataToSend As String
    Public WaitForResponse As Boolean
    Public AssignTo As String
    Public KeepOpen As Boolean
    Public Secure As Boolean

    ReadOnly Property ActionDescription() As String
        Get
            On Error Resume Next
            Dim desc As String = MarkupClassDesc(ClassDesc, Condition)
            ' Host and Port are joined as plain text, so Host srv with Port 25 shows as srv:25;
            ' Secure and TimeOut never appear in the description.
            desc &= MarkUp(DataToSend, SyntaxColor.Param1) & " To " & MarkUp(Host & ":" & Port, SyntaxColor.Param2)
            desc &= IIf(WaitForResponse, MarkUp(" (Wait For Response)", SyntaxColor.Param3), "")
            desc &= IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor), "")
            desc &= IIf(KeepOpen = True, MarkUp(" (Keep Open)", SyntaxColor.Param3), "")
            desc &= "</TextBlock>"
            Return desc

        End Get
    End Property

    Property XML() As String
        Get
            Try
                Dim x As New clsXML

                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(Host, "Host")
                x.Append(Port, "Port")
                ' The tag is spelled Timeout rather than the field's TimeOut, and the setter reads
                ' the same tag.
                x.Append(TimeOut, "Timeout")
                x.Append(DataToSend, "DataToSend")
                x.Append(WaitForResponse, "WaitForResponse")
                x.Append(AssignTo, "AssignTo")
                x.Append(KeepOpen, "KeepOpen")
                x.Append(Secure, "Secure")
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

                ' Fields are filled one at a time. If an Extract throws, the fields read before it
                ' keep their new values and the rest keep their old ones. The error only goes to
                ' SystemError.
                x.XML = value
                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(Host, "Host")
                x.Extract(Port, "Port")
                x.Extract(TimeOut, "Timeout")
                x.Extract(DataToSend, "DataToSend")
                x.Extract(WaitForResponse, "WaitForResponse")
                x.Extract(AssignTo, "AssignTo")
                x.Extract(KeepOpen, "KeepOpen")
                x.Extract(Secure, "Secure")
                x.Extract(Condition, "Condition", True)
            Catch
                SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

    Public Sub New()
        ClassName = "SendTCP"
        ClassDesc = "Send TCP Data"
        TimeOut = 5
        ID = UniqueKey()
        Enabled = True
    End Sub
End Class
