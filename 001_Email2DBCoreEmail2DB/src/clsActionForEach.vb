''' <summary>
''' Holds the settings for a loop block: the type of object to iterate, up to three assign targets,
''' a variable named by AssignIterationTo, and a condition. ActionDescription builds its own bold
''' "For Each" header instead of calling Core.MarkupClassDesc, so Condition does not appear in the
''' label, and it lists the three assign targets after it. The XML property saves and restores every
''' field by element name. ID is seeded from Core.UniqueKey and replaced by any stored ID.
''' </summary>
Public Class clsActionForEach
    Public ID As String
    Public ClassName As String = "ForEach"
    Public ClassDesc As String = "For Each"
    Public Enabled As Boolean = True
    Public Condition As String
    Public ObjectType As String
    Public AssignTo1 As String
    Public AssignTo2 As String
    Public AssignTo3 As String
    Public AssignIterationTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ' The three targets are joined with single spaces and only the outer ends are trimmed,
            ' so "A", "", "C" gives "A  C" with two inner spaces. AssignIterationTo is not part of
            ' the label. The TextBlock opened here is closed two lines below.
            Dim strReturn As String = "<TextBlock VerticalAlignment='Center'><Bold>" &
                "<Run Foreground='" & Core.SyntaxColor.IfBlock & "' Text='For Each'/>" &
            "</Bold>" & Core.MarkUp(" " & ObjectType, Core.SyntaxColor.Param1, False) & Core.MarkUp(" Assign To " & Trim(AssignTo1 & " " & AssignTo2 & " " & AssignTo3), Core.SyntaxColor.AssignToColor, False)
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
                oXML.Append(ObjectType, "ObjectType")
                oXML.Append(AssignTo1, "AssignTo1")
                oXML.Append(AssignTo2, "AssignTo2")
                oXML.Append(AssignTo3, "AssignTo3")
                oXML.Append(AssignIterationTo, "AssignIterationTo")
                ' Condition is nested as an XML fragment and read back with the True flag in the
                ' setter, so the two calls must stay in step.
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
                oXML.Extract(ObjectType, "ObjectType")
                oXML.Extract(AssignTo1, "AssignTo1")
                oXML.Extract(AssignTo2, "AssignTo2")
                oXML.Extract(AssignTo3, "AssignTo3")
                oXML.Extract(AssignIterationTo, "AssignIterationTo")
                oXML.Extract(Condition, "Condition", True)

            Catch
                Core.SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

End Class
