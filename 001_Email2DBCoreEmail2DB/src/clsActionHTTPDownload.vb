''' <summary>
''' Stores the settings of an action that downloads a file from a URL into a folder, optionally with
''' a login and an AssignTo name. ActionDescription renders these settings as colour-coded markup.
''' The XML property writes and reads the same fields under fixed tag names, which the getter and
''' setter must share.
''' </summary>
Public Class clsActionHTTPDownload
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean

    Public Condition As String

    Public URL As String
    Public Login As Short
    Public Username As String
    Public Password As String
    Public AssignTo As String
    Public DownloadPath As String
    Public DownloadFile As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim strDescription As String = ""
            ' Example: DownloadPath "C:\Temp" with DownloadFile "f.zip" describes the target as
            ' "C:\Temp\f.zip". An unset AssignTo has length zero and adds no suffix.
            strDescription = MarkupClassDesc(ClassDesc, Condition) & " From " & _
                MarkUp(URL, SyntaxColor.Param1) & _
                " To " & MarkUp(AppendSlash(DownloadPath) & DownloadFile, SyntaxColor.Param1) & _
                IIf(Len(AssignTo) > 0, MarkUp(" (Assign Path To " & AssignTo & ")", SyntaxColor.AssignToColor), "")
            ' This closing tag has no opening tag in this property, so the markup is balanced only
            ' if MarkupClassDesc's output opens it.
            strDescription &= "</TextBlock>"
            Return strDescription
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim pkgXML As New clsXML
                pkgXML.Append(ClassName, "Class")
                pkgXML.Append(ID, "ID")
                pkgXML.Append(Enabled, "Enabled")
                pkgXML.Append(URL, "URL")
                pkgXML.Append(Login, "Login")
                pkgXML.Append(Username, "Username")
                pkgXML.AppendPassword(Password, "Password")
                pkgXML.Append(AssignTo, "AssignTo")
                pkgXML.Append(DownloadPath, "DownloadPath")
                pkgXML.Append(DownloadFile, "DownloadFile")
                pkgXML.AppendXML(Condition, "Condition")

                Return pkgXML.GetXML

            Catch
                SystemError(ClassName & ".getXML")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)

            Try

                Dim pkgXML As New clsXML
                ' Class is never extracted, so ClassName keeps its value from New. An exception
                ' part way through leaves earlier fields updated and later ones unchanged.
                pkgXML.XML = Value

                pkgXML.Extract(ID, "ID")
                pkgXML.Extract(Enabled, "Enabled")
                pkgXML.Extract(URL, "URL")
                pkgXML.Extract(Login, "Login")
                pkgXML.Extract(Username, "Username")
                pkgXML.Extract(Password, "Password", , True)
                pkgXML.Extract(AssignTo, "AssignTo")
                pkgXML.Extract(DownloadPath, "DownloadPath")
                pkgXML.Extract(DownloadFile, "DownloadFile")
                pkgXML.Extract(Condition, "Condition", True)

            Catch
                SystemError(ClassName & ".setXML")
            End Try

        End Set
    End Property

    Private Function AppendSlash(ByVal Path As String) As String
        ' A backslash is added only when missing, so a path given with or without one yields a
        ' single separator.
        If Right(Path, 1) <> "\" Then
            Return Path & "\"
        Else
            Return Path
        End If
    End Function

    Public Sub New()
        ClassName = "HTTPDownload"
        ClassDesc = "Download File"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
