''' <summary>
''' Holds the settings of an action that reads or writes a file: the file name, text to write,
''' append and backup flags, format, line terminator, binary flag, and a name to assign read content
''' to. ActionDescription summarises the write and read options in one marked-up line. The XML
''' property saves and restores every setting through clsXML. New fills in the class name, a fresh
''' ID, Enabled and a CRLF line terminator.
''' </summary>
Public Class clsActionText
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public FileName As String
    Public [Append], Backup As Boolean
    Public Text As String
    Public Format As Short
    Public LineTerminator As String
    Public AssignTo As String
    Public Binary As Boolean

    ReadOnly Property ActionDescription() As String
        Get
            Dim desc As String
            ' Append and Backup are shown only when there is text to write. With empty Text the
            ' line shows just the file name, plus the read part if AssignTo is set.
            Dim HasText As Boolean = Len(Text) > 0

            desc = MarkupClassDesc(ClassDesc, Condition)
            desc &= MarkUp(FileName & IIf(HasText, " Write", ""), SyntaxColor.Param1)
            desc &= IIf(HasText And [Append], MarkUp(" (Append)", SyntaxColor.Param2), "")
            desc &= IIf(HasText And Backup, MarkUp(" (Make Backup)", SyntaxColor.Param2), "")

            If Len(AssignTo) > 0 Then 'reading a text file
                desc &= MarkUp(" (Read Text File Assign To " & AssignTo & ")", SyntaxColor.AssignToColor)
            End If

            desc &= "</TextBlock>"

            Return desc
        End Get
    End Property

    Property XML() As String
        Get
            Try
                Dim x As New clsXML

                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")

                x.Append(FileName, "FileName")
                x.Append([Append], "Append")
                x.Append(AssignTo, "AssignTo")
                x.Append(Backup, "Backup")
                x.Append(Text, "Text")
                x.Append(Format, "Format")
                x.Append(LineTerminator, "LineTerminator")
                x.Append(Binary, "Binary")

                x.AppendXML(Condition, "Condition")

                Return x.GetXML()
            Catch
                SystemError(ClassName & ".getXML")
                Return ""
            End Try
        End Get

        Set(ByVal value As String)
            Try
                Dim x As New clsXML

                x.XML = value

                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(FileName, "FileName")
                x.Extract([Append], "Append")
                x.Extract(AssignTo, "AssignTo")
                x.Extract(Backup, "Backup")
                x.Extract(Text, "Text")
                x.Extract(Format, "Format")
                x.Extract(LineTerminator, "LineTerminator")
                x.Extract(Binary, "Binary")

                x.Extract(Condition, "Condition", True)
            Catch
                SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

    Public Sub New()
        ClassName = "TextFile"
        ClassDesc = "Read/Write Text File"
        ID = UniqueKey()
        Enabled = True
        ' The terminator is kept as the word CRLF, not as the characters themselves, and is saved
        ' and loaded in that form.
        LineTerminator = "CRLF"
    End Sub
End Class
