''' <summary>
''' Stores the target folder for an action that moves the current message, and turns it into markup
''' and XML. FolderID and FolderName are saved and loaded together, but only FolderName appears in
''' the description.
''' </summary>
Public Class clsActionExMove

    'Core Settings
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    'Settings
    Public FolderID As String
    Public FolderName As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim a As String

            a = Core.MarkupClassDesc(ClassDesc, Condition)
            a = a & Core.MarkUp(FolderName, Core.SyntaxColor.Param1)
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
                oxml.Append(FolderID, "FolderID")
                oxml.Append(FolderName, "FolderName")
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
                x.Extract(FolderID, "FolderID")
                x.Extract(FolderName, "FolderName")
                x.Extract(Condition, "Condition", True)

            Catch
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set

    End Property

    ''' <summary>
    ''' A new action gets a fresh key from UniqueKey; loading XML replaces it with the stored ID.
    ''' </summary>
    Public Sub New()
        ClassName = "ExchangeMove"
        ClassDesc = "Move Current Message"
        ID = UniqueKey()
        Enabled = True
    End Sub
End Class
