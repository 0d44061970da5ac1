' Holds the settings for a file-system action. The fields are a numeric operation type, a source
' folder and file name, an optional destination folder and name, an optional variable to assign a
' result to, and a condition. ActionDescription turns the operation code into a name through
' OperationName and joins folders to names with AppendSlash. The XML property saves and restores
' the same fields by element name, and the constructor seeds ID from Core.UniqueKey.
Imports Chilkat

Public Class clsActionFileOps
    Public ID As String
    Public ClassName As String = "FileOps"
    Public ClassDesc As String = "File Operation"
    Public Enabled As Boolean = True
    Public Condition As String
    Public OperationType As Int16
    Public FilePath As String
    Public FileName As String
    Public FileToPath As String
    Public FileToName As String
    Public AssignTo As String

    Public Sub New()
        ID = Core.UniqueKey()
    End Sub

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strReturn As String = Core.MarkupClassDesc(ClassDesc, Condition) & " " &
            Core.MarkUp(OperationName(), Core.SyntaxColor.Param1, False) & " " &
            Core.MarkUp(AppendSlash(FilePath) & FileName, Core.SyntaxColor.Param1, False) &
                IIf(Len(FileToPath & FileToName) > 0, " To " & Core.MarkUp(IIf(Len(FileToPath) > 0, AppendSlash(FileToPath), "") & FileToName, Core.SyntaxColor.Param1, False), "") &
            IIf(Len(AssignTo) > 0, Core.MarkUp(" (Assign To " & AssignTo & ")", Core.SyntaxColor.AssignToColor, False), "")

            strReturn &= "</TextBlock>"
            Return strReturn
        End Get
    End Property

    ''' <summary>
    ''' Adds a trailing backslash unless one is already there, so "C:\Temp" becomes "C:\Temp\" and
    ''' "C:\Temp\" stays as it is. An empty or Nothing path has no last character, so the result is
    ''' just "\".
    ''' </summary>
    Private Function AppendSlash(ByVal Path As String) As String
        If Right(Path, 1) <> "\" Then
            Return Path & "\"
        Else
            Return Path
        End If
    End Function

    Private Function OperationName() As String

        ' Codes 0 to 4 map to the five operation names. Any other value yields an empty name, so
        ' the description then shows no operation text.
        Select Case OperationType
            Case 0
                Return "Create Folder"
            Case 1
                Return "Copy File"
            Case 2
                Return "Move File"
            Case 3
                Return "Delete File"
            Case 4
                Return "Rename File"
            Case Else
                Return ""
        End Select

    End Function

    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Enabled, "Enabled")
                ' The operation is stored as its number, so the 0 to 4 mapping in OperationName
                ' must stay stable for saved actions to read back correctly.
                oXML.Append(OperationType, "OperationType")
                oXML.Append(FilePath, "FilePath")
                oXML.Append(FileName, "FileName")
                oXML.Append(FileToPath, "FileToPath")
                oXML.Append(FileToName, "FileToName")
                oXML.Append(AssignTo, "AssignTo")

                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML()
            Catch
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
                oXML.Extract(OperationType, "OperationType")
                oXML.Extract(FilePath, "FilePath")
                oXML.Extract(FileName, "FileName")
                oXML.Extract(FileToPath, "FileToPath")
                oXML.Extract(FileToName, "FileToName")
                oXML.Extract(AssignTo, "AssignTo")
                oXML.Extract(Condition, "Condition", True)

            Catch
                Core.SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

End Class
