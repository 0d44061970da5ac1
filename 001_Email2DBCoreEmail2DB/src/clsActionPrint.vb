''' <summary>
''' Stores the options of an action that prints a message: whether to print the original email, the
''' extracted fields, PDF attachments or HTML, and which printer to use. ActionDescription shows
''' only some of these options. The XML property saves and reloads all of them along with ID,
''' Enabled and Condition. The constructor supplies a unique ID and enables the action.
''' </summary>
Public Class clsActionPrint

#Region "Standard 3.2 Action Class Properities"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition)
            ' Only the extracted-fields flag, the PDF flag and the printer name feed the
            ' description; PrintTheOriginalEmail and PrintHTML are saved but never shown.
            If Me.PrintExtractedData = True Then ActionDescription &= Core.MarkUp(" (Print Extracted Fields)", Core.SyntaxColor.Param1, False)
            If Me.PrintPDFAttach = True Then ActionDescription &= Core.MarkUp(" (Print PDF Attachments)", Core.SyntaxColor.Param1, False)
            ' An empty printer name adds nothing, leaving the class description plus any flag
            ' notes before the closing tag.
            If Len(Me.PrintPrinterToUse) > 0 Then ActionDescription &= " Print To" & Core.MarkUp(Me.PrintPrinterToUse, Core.SyntaxColor.Param2, False)

            ActionDescription &= "</TextBlock>"
        End Get
    End Property
#End Region

#Region "Class Specific Properities"

    Public PrintTheOriginalEmail As Boolean
    Public PrintExtractedData As Boolean
    Public PrintPDFAttach As Boolean
    Public PrintPrinterToUse As String
    Public PrintHTML As Boolean
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.PrintPrinterToUse, "PrintPrinterToUse")
                ' The tag name written here must match the one read in the setter exactly,
                ' spelling included, or stored values for this flag stop loading.
                oXML.Append(Me.PrintTheOriginalEmail, "PrintTheOrginalEmail")
                oXML.Append(Me.PrintExtractedData, "PrintExtractedData")
                oXML.Append(Me.PrintPDFAttach, "PrintPDFAttach")
                oXML.Append(Me.PrintHTML, "PrintHTML")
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
                oXML.Extract(Me.PrintPrinterToUse, "PrintPrinterToUse", False, False)
                oXML.Extract(Me.PrintTheOriginalEmail, "PrintTheOrginalEmail", False, False)
                oXML.Extract(Me.PrintExtractedData, "PrintExtractedData", False, False)
                oXML.Extract(Me.PrintPDFAttach, "PrintPDFAttach", False, False)
                oXML.Extract(Me.PrintHTML, "PrintHTML", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)

            Catch
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region

    Public Sub New()
        Me.ClassName = "Print"
        Me.ClassDesc = "Print Message"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
    End Sub
End Class
