''' <summary>
''' Holds the settings of an action that runs a report by Name, with optional export to a file.
''' ActionDescription summarises the name and the export options. The XML property saves and reloads
''' every setting. ExportTempFile builds a fresh path in the Temp folder under Core.DDFPath, with an
''' extension that follows ExportFormat. A new instance gets a unique key and is enabled.
''' </summary>
Public Class clsActionReport

#Region "Standard 3.2 Action Class Properities"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ReadOnly Property ActionDescription() As String
        Get
            ' Errors while building the text are passed over rather than raised, so this property
            ' never throws to its caller.
            On Error Resume Next
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition) & " " & Core.MarkUp(Name, Core.SyntaxColor.Param1, False)
            If Export = True Then
                ' With ExportCreateTempFile set, the text reads Temporary File, and ExportFileName
                ' is not shown even if it is filled in.
                ActionDescription &= " Export To " & Core.MarkUp(IIf(Me.ExportCreateTempFile = True, "Temporary File", Me.ExportFileName), Core.SyntaxColor.Param2, False)
            End If
            ' The filename note and the Dont Print note are added whatever the Export flag is, so
            ' they can appear without an export clause.
            If Len(Me.ExportAssignFilenameTo) > 0 Then ActionDescription &= Core.MarkUp(" (Assign Filename To " & Me.ExportAssignFilenameTo & ")", Core.SyntaxColor.AssignToColor, False)
            If Me.ExportDontPrint = True Then ActionDescription &= Core.MarkUp(" (Dont Print)", Core.SyntaxColor.Param3, False)
            ActionDescription &= "</TextBlock>"

        End Get
    End Property
#End Region

#Region "Class Specific Properities"
    Public PrinterToUse As String
    Public Name As String
    Public Data As String

    Public Export As Boolean
    ''' <summary>
    ''' ExportFormat selects the file extension in ExportTempFile, where only the values 0 to 5 are
    ''' mapped.
    ''' </summary>
    Public ExportFormat As Int16
    Public ExportFileName As String
    Public ExportDontPrint As Boolean
    Public ExportCreateTempFile As Boolean
    Public ExportAssignFilenameTo As String
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")

                oXML.Append(Me.PrinterToUse, "PrinterToUse")
                oXML.Append(Me.Export, "Export")
                oXML.Append(Me.ExportDontPrint, "ExportDontPrint")
                oXML.Append(Me.ExportFileName, "ExportFileName")
                oXML.Append(Me.ExportFormat, "ExportFormat")
                oXML.Append(Me.ExportCreateTempFile, "ExportCreateTempFile")
                oXML.Append(Me.ExportAssignFilenameTo, "ExportAssignFilenameTo")
                oXML.Append(Me.Data, "Data")
                oXML.Append(Me.Name, "Name")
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
                oXML.Extract(Me.PrinterToUse, "PrinterToUse", False, False)
                oXML.Extract(Me.Export, "Export", False, False)
                oXML.Extract(Me.ExportDontPrint, "ExportDontPrint", False, False)
                oXML.Extract(Me.ExportFileName, "ExportFileName", False, False)
                oXML.Extract(Me.ExportFormat, "ExportFormat", False, False)
                oXML.Extract(Me.ExportCreateTempFile, "ExportCreateTempFile", False, False)
                oXML.Extract(Me.ExportAssignFilenameTo, "ExportAssignFilenameTo", False, False)
                oXML.Extract(Me.Data, "Data", False, False)
                oXML.Extract(Me.Name, "Name", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)

            Catch
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region
    Public ReadOnly Property ExportTempFile() As String
        Get
            Try
                Dim sExt As String = ""
                ' The mapping is 0 pdf, 1 rtf, 2 htm, 3 txt, 4 tiff and 5 xls. Any other value
                ' leaves sExt empty, so the name ends in a bare dot.
                Select Case Me.ExportFormat
                    Case 0 : sExt = "pdf"
                    Case 1 : sExt = "rtf"
                    Case 2 : sExt = "htm"
                    Case 3 : sExt = "txt"
                    Case 4 : sExt = "tiff"
                    Case 5 : sExt = "xls"
                End Select
                ' A new GUID is drawn on every read, so two reads give two different paths; keep
                ' the result when the same file is needed again. For ExportFormat 2, the result is
                ' Core.DDFPath, then Temp\, then the GUID, then .htm.
                ExportTempFile = Core.DDFPath & "Temp\" & Core.GetGUID() & "." & sExt

            Catch
                Core.SystemError("clsAccountActionReport.ExportTempPath", "")
                Return ""
            End Try

        End Get
    End Property

    Public Sub New()
        Me.ClassName = "Report"
        Me.ClassDesc = "Run A Report"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
    End Sub

End Class
