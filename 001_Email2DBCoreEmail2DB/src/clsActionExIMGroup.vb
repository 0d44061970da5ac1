''' <summary>
''' Stores the settings of an action that creates a Lync contact group through EWS, with an optional
''' name under which the new group's ID is kept. It renders them as one markup line and round-trips
''' them as XML. The getter and setter cover the same elements, apart from "Class", which is only
''' written.
''' </summary>
Public Class clsActionExIMGroup

    'Core Settings
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    'Settings
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String

    Public GroupName As String
    Public AssignIDTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim a As String

            ' The assign-to note appears only when AssignIDTo is non-empty, and it uses
            ' AssignToColor. For example, GroupName G with AssignIDTo V gives G, then "(Assign
            ' Group ID To V)", then " On " and the URL.
            a = Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(GroupName, Core.SyntaxColor.Param1) & IIf(Len(AssignIDTo) > 0, Core.MarkUp(" (Assign Group ID To " & AssignIDTo & ")", Core.SyntaxColor.AssignToColor), "") & " On " & Core.MarkUp(EWSUrl, Core.SyntaxColor.Param3)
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
                oxml.Append(EWSUrl, "EWSUrl")
                oxml.Append(EWSUsername, "EWSUsername")
                oxml.AppendPassword(EWSPassword, "EWSPassword")
                oxml.Append(GroupName, "GroupName")
                oxml.Append(AssignIDTo, "AssignIDTo")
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
                x.Extract(EWSUrl, "EWSUrl")
                x.Extract(EWSUsername, "EWSUsername")
                x.Extract(EWSPassword, "EWSPassword", False, True)
                x.Extract(GroupName, "GroupName")
                x.Extract(AssignIDTo, "AssignIDTo")
                x.Extract(Condition, "Condition", True)

            Catch
                ' Errors are reported but not rethrown, so a bad document can leave the action
                ' only partly loaded.
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set

    End Property

    Public Sub New()
        ClassName = "ExchangeIMGroup"
        ClassDesc = "Create Lync Group"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
