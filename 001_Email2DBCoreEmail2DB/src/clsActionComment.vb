''' <summary>
''' Represents a comment entry in the action list: a text note plus a DontShowInLog flag whose False
''' value adds a (Log) marker. Unlike the other actions, its description writes its own TextBlock
''' instead of using the class description and condition. Its XML carries only class, ID, comment
''' text and the flag, so Enabled and Condition keep their defaults after loading.
''' </summary>
Public Class clsActionComment
    Public Id As String
    Public ClassName As String = "Comment"
    Public ClassDesc As String = "Comment"
    Public Enabled As Boolean = True
    Public Condition As String

    Public Comment As String
    Public DontShowInLog As Boolean

    Public ReadOnly Property ActionDescription() As String
        Get
            ' The " (Log)" marker appears when DontShowInLog is False, so a new comment, whose
            ' flag defaults to False, shows it.
            ActionDescription = "<TextBlock VerticalAlignment='Center'>" _
                                & MarkUp("// " + Comment, SyntaxColor.Comment) _
                                & IIf(DontShowInLog = False, MarkUp(" (Log)", SyntaxColor.Param3), "") _
                                & "</TextBlock>"
        End Get
    End Property

    Public Property XML() As String
        Get
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML

                eConfig.Append(ClassName, "Class")
                eConfig.Append(Id, "ID")
                eConfig.Append(Comment, "Comment")
                eConfig.Append(DontShowInLog, "DontShowInLog")

                XML = eConfig.GetXML

            Catch ex As Exception
                SystemError(ClassName + ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML
                eConfig.XML = Value

                eConfig.Extract(Id, "ID", , False)
                eConfig.Extract(Comment, "Comment", , False)
                eConfig.Extract(Me.DontShowInLog, "DontShowInLog", , False)

            Catch ex As Exception
                SystemError(ClassName + ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        Id = UniqueKey()
    End Sub

End Class
