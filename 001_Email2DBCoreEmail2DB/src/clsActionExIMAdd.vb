''' <summary>
''' Keeps the settings of an action that adds an IM contact to a named Lync contact group over EWS,
''' and renders them as markup or as XML. ActionDescription and the XML getter read the public
''' fields. The XML setter refills those fields from a document made by the getter, matching element
''' names one for one. ClassName and ClassDesc come only from the constructor.
''' </summary>
Public Class clsActionExIMAdd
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
    Public IMAddress As String
    Public IMDisplayAs As String
    Public AssignIDTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim a As String

            a = Core.MarkupClassDesc(ClassDesc, Condition)
            ' The display name is added in brackets only when it is non-empty, and Len of Nothing
            ' is 0, so an unset IMDisplayAs adds nothing. For example, IMAddress X with
            ' IMDisplayAs Y gives "X (Y)"; with no display name it gives just "X".
            a = a & Core.MarkUp(IMAddress & IIf(Len(IMDisplayAs) > 0, " (" & IMDisplayAs & ")", ""), Core.SyntaxColor.Param1)
            a = a & " To IM Group " & Core.MarkUp(GroupName, Core.SyntaxColor.Param1)
            a = a & " On " & Core.MarkUp(EWSUrl, Core.SyntaxColor.Param3)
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
                ' The password is written through AppendPassword and read back through Extract
                ' with the extra False, True arguments; these two calls form a pair and must be
                ' changed together.
                oxml.AppendPassword(EWSPassword, "EWSPassword")
                oxml.Append(GroupName, "GroupName")
                oxml.Append(IMAddress, "IMAddress")
                oxml.Append(IMDisplayAs, "IMDisplayAs")
                oxml.Append(AssignIDTo, "AssignIDTo")
                oxml.AppendXML(Condition, "Condition")

                Return oxml.GetXML()

            Catch
                Call Core.SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                Dim oxml As New clsXML
                oxml.XML = value

                oxml.Extract(ID, "ID")
                oxml.Extract(Enabled, "Enabled")
                oxml.Extract(EWSUrl, "EWSUrl")
                oxml.Extract(EWSUsername, "EWSUsername")
                oxml.Extract(EWSPassword, "EWSPassword", False, True)
                oxml.Extract(GroupName, "GroupName")
                oxml.Extract(IMAddress, "IMAddress")
                oxml.Extract(IMDisplayAs, "IMDisplayAs")
                oxml.Extract(AssignIDTo, "AssignIDTo")
                oxml.Extract(Condition, "Condition", True)

            Catch
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ClassName = "ExchangeIMAdd"
        ClassDesc = "Add Contact To Lync Group"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
