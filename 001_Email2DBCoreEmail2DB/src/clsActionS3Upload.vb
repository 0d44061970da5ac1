''' <summary>
''' Holds the settings of an upload-to-S3 action and converts them to and from XML, but performs no
''' upload itself. The constructor sets the fixed class name, a fresh ID and Enabled. The XML setter
''' then overwrites the fields from saved XML, and the getter writes them back under the same tag
''' names. ActionDescription builds the marked-up one-line summary for the action.
''' </summary>
Public Class clsActionS3Upload
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public HasError As Boolean
    Public LastError As String
    Public Condition As String
    Public Mask As String
    Public MaxFileSize As Integer
    Public IncludeInline As Boolean
    Public FileName As String
    Public BucketName As String
    Public FolderPath As String
    Public SecretKey As String
    Public PublicKey As String
    Public IncludeNameMeta As Boolean
    Public RenameTo As String
    Public FieldAssignTo As String

    Sub New()
        ClassName = "S3Upload"
        ClassDesc = "Upload To Amazon S3"
        ' Each new instance gets its own key; loading saved XML replaces it with the stored ID.
        ID = Core.UniqueKey
        Enabled = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String

            ' The summary is the condition-aware class description followed by the file name and
            ' bucket in two parameter colours, e.g. FileName "*.pdf" and BucketName "inbox" end in
            ' "*.pdf To Bucket inbox".
            str = MarkupClassDesc(ClassDesc, Condition) &
                MarkUp(FileName, SyntaxColor.Param1, False) &
                " To Bucket " & MarkUp(BucketName, SyntaxColor.Param2, False)

            Return str & "</TextBlock>"
        End Get
    End Property

    Public Property XML As String
        Get
            Try
                Dim tXML As New clsXML

                ' ClassName is written under the tag "Class", but the setter never reads it back,
                ' so the constructor's value is kept.
                tXML.Append(ClassName, "Class")
                tXML.Append(ID, "ID")
                tXML.Append(Enabled, "Enabled")
                tXML.Append(Mask, "Mask")
                tXML.Append(MaxFileSize, "MaxFileSize")
                tXML.Append(FileName, "FileName")
                tXML.Append(RenameTo, "RenameTo")
                tXML.Append(FieldAssignTo, "FieldAssignTo")
                tXML.Append(IncludeInline, "IncludeInline")
                tXML.Append(IncludeNameMeta, "IncludeNameMeta")
                tXML.Append(BucketName, "BucketName")
                tXML.Append(FolderPath, "FolderPath")
                ' Only the secret key uses AppendPassword, and it is read back with Extract's last
                ' flag True; keep the two sides paired.
                tXML.AppendPassword(SecretKey, "SecretKey")
                tXML.Append(PublicKey, "PublicKey")
                ' Condition alone uses AppendXML and is extracted with the third flag True; both
                ' sides must match.
                tXML.AppendXML(Condition, "Condition")

                Return tXML.GetXML
            Catch
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)

            Try
                Dim tXML As New clsXML

                tXML.XML = Value

                tXML.Extract(ID, "ID", False, False)
                tXML.Extract(Enabled, "Enabled", False, False)
                tXML.Extract(Mask, "Mask", False, False)
                tXML.Extract(MaxFileSize, "MaxFileSize", False, False)
                tXML.Extract(FileName, "FileName", False, False)
                tXML.Extract(RenameTo, "RenameTo", False, False)
                tXML.Extract(FieldAssignTo, "FieldAssignTo", False, False)
                tXML.Extract(IncludeInline, "IncludeInline", False, False)
                tXML.Extract(IncludeNameMeta, "IncludeNameMeta", False, False)
                tXML.Extract(BucketName, "BucketName", False, False)
                tXML.Extract(FolderPath, "FolderPath", False, False)
                tXML.Extract(SecretKey, "SecretKey", False, True)
                tXML.Extract(PublicKey, "PublicKey", False, False)
                tXML.Extract(Condition, "Condition", True, False)
            Catch
                SystemError(ClassName & ".getXML", "")
            End Try

        End Set
    End Property

End Class
