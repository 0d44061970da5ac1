' Holds the settings for an action that posts text to Facebook: the post text, a block of OAuth
' XML and an optional condition. The XML property nests OAuthXML and Condition as fragments
' through AppendXML and restores them with Extract's True flag. The post text travels as a plain
' element. ActionDescription shows only the post text.
Imports Chilkat

Public Class clsActionFacebook
    Public ID As String
    Public ClassName As String = "Facebook"
    Public ClassDesc As String = "Post To Facebook"
    Public Enabled As Boolean = True
    Public Condition As String
    Public OAuthXML As String
    Public PostText As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strReturn As String = Core.MarkupClassDesc(ClassDesc, Condition) & " " & Core.MarkUp(PostText, Core.SyntaxColor.Param1, False)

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
                ' OAuthXML is appended as a nested XML fragment, matching the True flag passed
                ' when the setter extracts it.
                oXML.AppendXML(OAuthXML, "OAuthXML")
                oXML.Append(PostText, "PostText")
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
                oXML.Extract(OAuthXML, "OAuthXML", True)
                oXML.Extract(PostText, "PostText")
                oXML.Extract(Condition, "Condition", True)

            Catch
                Core.SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

End Class
