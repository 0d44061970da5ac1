''' <summary>
''' Keeps the message and style of an action that shows a popup message. ActionDescription renders
''' the message after the class description. The XML property stores and restores PopupMessage,
''' PopupStyle, ID, Enabled and Condition by tag name. New instances start enabled, with a unique
''' key and a preset style string.
''' </summary>
Public Class clsActionPopup

#Region "Standard 3.2 Action Class Properities"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ReadOnly Property ActionDescription() As String
        Get
            ' The message is appended straight after the class description, with no separator
            ' added here.
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(Me.PopupMessage, Core.SyntaxColor.Param1, False)
            ActionDescription &= "</TextBlock>"
        End Get
    End Property
#End Region

#Region "Class Specific Properities"
    Public PopupStyle As String
    Public PopupMessage As String
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.PopupMessage, "PopupMessage")
                oXML.Append(Me.PopupStyle, "PopupStyle")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                Core.SystemError(Me.ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try

                Dim oXML As New clsXML
                oXML.XML = value

                oXML.Extract(Me.ID, "ID", False, False)
                oXML.Extract(Me.Enabled, "Enabled", False, False)
                oXML.Extract(Me.PopupMessage, "PopupMessage", False, False)
                oXML.Extract(Me.PopupStyle, "PopupStyle", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)

            Catch
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region

    Public Sub New()
        Me.ClassName = "Popup"
        Me.ClassDesc = "Send Popup Message"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
        ' Gives a popup created in code a pipe-separated style before any XML is loaded; a
        ' PopupStyle tag read by the XML setter replaces it.
        Me.PopupStyle = "-2147483635|1|0|0"
    End Sub


End Class
