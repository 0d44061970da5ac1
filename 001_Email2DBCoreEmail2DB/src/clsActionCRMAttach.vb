''' <summary>
''' Holds the settings of an action that uploads attachments or a named file to a CRM entity: login
''' parameters, CRM and entity identifiers, file mask, size limit, inline handling, rename and
''' assignment target. ActionDescription shows the CRM type, the entity and either the file name or
''' the mask. The XML property saves and reloads each field under a fixed tag. The CRM type lives in
''' InternalCRMType and is exposed through the CRMType property.
''' </summary>
Public Class clsActionCRMAttach
    Public ID As String
    Public ClassName As String = "CRMAttach"
    Public ClassDesc As String = "Upload To CRM"
    Public Enabled As Boolean = True
    Public Condition As String
    Public LoginParams As String
    Public CRMClassName As String
    Public CRMDisplayName As String
    Public CRMEntityType As String
    Public CRMEntityName As String
    Public CRMEntityIDField As String
    Public InternalCRMType As String
    Public Mask As String
    Public MaxFileSize As Integer
    Public IncludeInline As Boolean
    Public FileName As String
    Public RenameTo As String
    Public FieldAssignTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ' Errors skip to the next statement, so a failing step leaves part of the description
            ' out instead of throwing.
            On Error Resume Next

            ActionDescription = MarkupClassDesc(ClassDesc, Condition)
            ActionDescription += MarkUp(CRMType, SyntaxColor.Param1)
            ' The file name wins when it has any characters, otherwise the mask is shown. Because
            ' Len counts Nothing as 0, FileName "report.pdf" shows report.pdf, while an unset
            ' FileName with Mask "*.pdf" shows *.pdf.
            ActionDescription += MarkUp(CRMEntityName, SyntaxColor.Param2) _
                              + MarkUp(IIf(Len(FileName) > 0, FileName, Mask), SyntaxColor.Param3) _
                              + "</TextBlock>"
        End Get
    End Property

    ''' <summary>
    ''' A plain pass-through to InternalCRMType with no checks.
    ''' </summary>
    Public Property CRMType() As String
        Get
            Return InternalCRMType
        End Get
        Set(ByVal Value As String)
            InternalCRMType = Value
        End Set
    End Property

    Public Property XML() As String
        Get
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML

                eConfig.Append(ClassName, "Class")
                eConfig.Append(ID, "ID")
                eConfig.Append(Enabled, "Enabled")
                eConfig.Append(LoginParams, "LoginParams")
                eConfig.Append(CRMClassName, "CRMClassName")
                eConfig.Append(CRMDisplayName, "CRMDisplayName")
                eConfig.Append(CRMEntityType, "CRMEntityType")
                eConfig.Append(CRMEntityName, "CRMEntityName")
                eConfig.Append(CRMEntityIDField, "CRMEntityIDField")
                ' The field is stored under the tag "CRMType" rather than its own name, and the
                ' setter reads the same tag.
                eConfig.Append(InternalCRMType, "CRMType")
                eConfig.Append(Mask, "Mask")
                ' MaxFileSize is an Integer and stays 0 when never set.
                eConfig.Append(MaxFileSize, "MaxFileSize")
                eConfig.Append(IncludeInline, "IncludeInline")
                eConfig.Append(FileName, "FileName")
                eConfig.Append(RenameTo, "RenameTo")
                eConfig.Append(FieldAssignTo, "FieldAssignTo")
                eConfig.AppendXML(Condition, "Condition")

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
                ' ID is read first, replacing the key made in the constructor. Class is not read,
                ' so ClassName keeps its default.
                eConfig.Extract(ID, "ID", , False)
                eConfig.Extract(Enabled, "Enabled", , False)
                eConfig.Extract(LoginParams, "LoginParams", , False)
                eConfig.Extract(CRMClassName, "CRMClassName", , False)
                eConfig.Extract(CRMDisplayName, "CRMDisplayName", , False)
                eConfig.Extract(CRMEntityType, "CRMEntityType", , False)
                eConfig.Extract(CRMEntityName, "CRMEntityName", , False)
                eConfig.Extract(CRMEntityIDField, "CRMEntityIDField", , False)
                eConfig.Extract(InternalCRMType, "CRMType", , False)
                eConfig.Extract(Mask, "Mask", , False)
                eConfig.Extract(MaxFileSize, "MaxFileSize", , False)
                eConfig.Extract(IncludeInline, "IncludeInline", , False)
                eConfig.Extract(FileName, "FileName", , False)
                eConfig.Extract(RenameTo, "RenameTo", , False)
                eConfig.Extract(FieldAssignTo, "FieldAssignTo", , False)
                eConfig.Extract(Condition, "Condition", True)

            Catch ex As Exception
                SystemError(ClassName + ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ID = UniqueKey()
    End Sub
End Class
