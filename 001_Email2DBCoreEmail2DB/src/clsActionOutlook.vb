''' <summary>
''' Holds the settings of an action aimed at an Outlook contact folder, kept both as an ID and as a
''' display name. ActionDescription builds the marked-up text shown for the action. The XML property
''' writes these fields out and reads them back by tag name, so the action can be stored and
''' reloaded. A new instance gets a fresh key and is enabled, and loading XML afterwards replaces
''' the ID, flag, folder fields and Condition with the stored values.
''' </summary>
Public Class clsActionOutlook

#Region "Standard 3.2 Action Class Properties"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ' Only the folder name appears in the text; the folder ID is serialised but never
            ' displayed.
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition) & " To " & Core.MarkUp(Me.OutlookContactFolderName, Core.SyntaxColor.Param1, False)
            ' No opening tag is written in this class, so this closing tag pairs with whatever
            ' Core.MarkupClassDesc puts at the start of the string.
            ActionDescription &= "</TextBlock>"
        End Get
    End Property
#End Region

#Region "Class Specific Properties"
    Public OutlookContactFolderID As String
    Public OutlookContactFolderName As String
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.OutlookContactFolderID, "OutlookContactFolderID")
                oXML.Append(Me.OutlookContactFolderName, "OutlookContactFolderName")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                ' On failure the error is reported and an empty string is returned, so callers
                ' must treat an empty result as a failed serialisation.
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
                oXML.Extract(Me.OutlookContactFolderID, "OutlookContactFolderID", False, False)
                oXML.Extract(Me.OutlookContactFolderName, "OutlookContactFolderName", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)

            Catch
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region


    Public Sub New()
        Me.ClassName = "OutlookContact"
        Me.ClassDesc = "Update Outlook Contact"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
    End Sub

End Class
