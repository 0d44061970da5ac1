' Holds the settings for an action that creates an Exchange note: server URL and credentials,
' subject, body, colour, dimensions and an optional condition. The XML property writes these
' public fields as named elements after a leading "Class" element, and its setter reads each one
' back by the same name. ActionDescription renders only the subject and server URL as display
' markup. A new instance gets an ID from Core.UniqueKey, and assigning XML then extracts the
' stored ID over it.
Imports Chilkat

Public Class clsActionExNote
    Public ID As String
    Public ClassName As String = "ExchangeNote"
    Public ClassDesc As String = "Create Exchange Note"
    Public Enabled As Boolean = True
    Public Condition As String
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String
    Public Subject As String
    Public Body As String
    Public Color As String
    Public Dimensions As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strReturn As String = Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(Subject, Core.SyntaxColor.Param1, False) &
            " On " & Core.MarkUp(EWSUrl, Core.SyntaxColor.Param3, False)


            ' The closing tag is added unconditionally, so the text built above must leave a
            ' TextBlock element open.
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
                oXML.Append(EWSUrl, "EWSUrl")
                oXML.Append(EWSUsername, "EWSUsername")
                ' The password goes through AppendPassword rather than Append and is read back
                ' with the extra False, True flags in the setter, so the two calls must change
                ' together.
                oXML.AppendPassword(EWSPassword, "EWSPassword")
                oXML.Append(Subject, "Subject")
                oXML.Append(Body, "Body")
                oXML.Append(Color, "Color")
                oXML.Append(Dimensions, "Dimensions")

                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML()
            Catch
                ' On any failure the error is reported and an empty string is returned instead of
                ' partial XML.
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
                oXML.Extract(EWSUrl, "EWSUrl")
                oXML.Extract(EWSUsername, "EWSUsername")
                oXML.Extract(EWSPassword, "EWSPassword", False, True)
                oXML.Extract(Subject, "Subject")
                oXML.Extract(Body, "Body")
                oXML.Extract(Color, "Color")
                oXML.Extract(Dimensions, "Dimensions")
                oXML.Extract(Condition, "Condition", True)

            Catch
                Core.SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

End Class
