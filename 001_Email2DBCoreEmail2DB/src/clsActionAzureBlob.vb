''' <summary>
''' Holds the settings of an action that gets or updates a blob in an Azure storage container. It
''' shows those settings as a coloured one-line description and round-trips them through XML. Update
''' chooses the mode, which decides the assignment targets shown and whether the attachment mask is
''' mentioned. The XML getter writes each setting under a fixed tag and the setter reads the same
''' tags, so a renamed tag must change on both sides. The constructor sets a fresh ID, which the
''' setter reads the stored ID over.
''' </summary>
Public Class clsActionAzureBlob
    Public ID As String
    Public ClassName As String = "AzureBlob"
    Public ClassDesc As String = "Get/Update Azure Blob"
    Public Enabled As Boolean = True
    Public Condition As String
    Public AccessKey As String
    Public Account As String
    Public UseHTTPS As Boolean = True
    Public Container As String
    Public Name As String
    Public Data As String
    Public AttachmentMask As String
    Public AttachmentInline As Boolean
    Public AttachmentAppend As Boolean = True
    Public AttachmentUnique As Boolean = True
    Public AttachmentAssignURLS As String
    Public AssignTo As String
    Public AssignURLTo As String
    Public Update As Boolean

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim AssignText As String = ""

            ' Any error, such as reading .Length of a string field that is still Nothing, moves on
            ' to the next statement, so that suffix is left out instead of the property throwing.
            On Error Resume Next

            If Update Then
                ' In update mode the first suffix is assigned with = and the second appended, so
                ' AttachmentAssignURLS "Urls" and AssignURLTo "U" give " (Assign Attachment URLs
                ' To Urls)" followed by " (Assign URL To U)".
                If AttachmentAssignURLS.Length > 0 Then AssignText = MarkUp(" (Assign Attachment URLs To " + AttachmentAssignURLS + ")", SyntaxColor.AssignToColor)
                If AssignURLTo.Length > 0 Then AssignText += MarkUp(" (Assign URL To " + AssignURLTo + ")", SyntaxColor.AssignToColor)
            Else
                ' In get mode only AssignTo is shown; both URL targets are ignored.
                If AssignTo.Length > 0 Then AssignText = MarkUp(" (Assign To " + AssignTo + ")", SyntaxColor.AssignToColor)
            End If

            ActionDescription = MarkupClassDesc(ClassDesc, Condition)
            ActionDescription += MarkUp("Account " + Account, SyntaxColor.Param1)
            ' IIf evaluates both branches and And does not short-circuit, and Len counts Nothing
            ' as 0, so an unset mask just drops the attachment note. For example, Update False,
            ' Name "a.txt" and Container "docs" give "... Get Blob a.txt In Container docs" plus
            ' any assign suffix.
            ActionDescription = ActionDescription & IIf(Update, " Update", " Get") & " Blob " & MarkUp(Name, SyntaxColor.Param2) _
                                 & " In Container " & MarkUp(Container, SyntaxColor.Param2) _
                                 & IIf(Update And Len(AttachmentMask) > 0, " (Save Attachments " + MarkUp(AttachmentMask, SyntaxColor.Param3) + ")", "") & AssignText

            ActionDescription += "</TextBlock>"

        End Get
    End Property
    Public Property XML() As String
        Get
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML

                eConfig.Append(ClassName, "Class")
                eConfig.Append(ID, "ID")
                eConfig.Append(Enabled, "Enabled")
                ' The access key goes through AppendPassword, and the setter reads it with its
                ' last argument True to match.
                eConfig.AppendPassword(AccessKey, "AccessKey")
                eConfig.Append(Account, "Account")
                eConfig.Append(UseHTTPS, "UseHTTPS")
                eConfig.Append(Container, "Container")
                eConfig.Append(Name, "Name")
                eConfig.Append(Data, "Data")
                eConfig.Append(AttachmentMask, "AttachmentMask")
                eConfig.Append(AttachmentInline, "AttachmentInline")
                eConfig.Append(AttachmentAppend, "AttachmentAppend")
                eConfig.Append(AttachmentUnique, "AttachmentUnique")
                eConfig.Append(AttachmentAssignURLS, "AttachmentAssignURLS")
                eConfig.Append(AssignTo, "AssignTo")
                eConfig.Append(AssignURLTo, "AssignURLTo")
                eConfig.Append(Update, "Update")
                eConfig.AppendXML(Condition, "Condition")

                XML = eConfig.GetXML

            Catch ex As Exception
                ' On any failure the error is reported and an empty string is returned instead of
                ' a partial document.
                SystemError(ClassName + ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML
                eConfig.XML = Value

                eConfig.Extract(ID, "ID", , False)
                eConfig.Extract(Enabled, "Enabled", , False)
                eConfig.Extract(AccessKey, "AccessKey", , True)
                eConfig.Extract(Account, "Account", , False)
                eConfig.Extract(UseHTTPS, "UseHTTPS", , False)
                eConfig.Extract(Container, "Container", , False)
                eConfig.Extract(Name, "Name", , False)
                eConfig.Extract(Data, "Data", , False)
                eConfig.Extract(AttachmentMask, "AttachmentMask", , False)
                eConfig.Extract(AttachmentInline, "AttachmentInline", , False)
                eConfig.Extract(AttachmentAppend, "AttachmentAppend", , False)
                eConfig.Extract(AttachmentUnique, "AttachmentUnique", , False)
                eConfig.Extract(AttachmentAssignURLS, "AttachmentAssignURLS", , False)
                eConfig.Extract(AssignTo, "AssignTo", , False)
                eConfig.Extract(AssignURLTo, "AssignURLTo", , False)
                eConfig.Extract(Update, "Update", , False)

                ' Condition is read with True as the third argument, pairing with AppendXML on the
                ' write side; the Class tag is never read, so ClassName keeps its default.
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
