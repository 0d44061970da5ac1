''' <summary>
''' Describes an action that marks the current message as junk or not junk through EWS, and also
''' chooses whether the item is moved. It saves these choices as XML together with the connection
''' settings. The two flags IsJunk and MoveItem drive both the description text and what is stored.
''' </summary>
Public Class clsActionExJunk

    'Core Settings
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    'Settings
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String

    ''' <summary>
    ''' Both flags start True, so a new action blocks the sender and moves the message; the
    ''' initializers run before the constructor body.
    ''' </summary>
    Public IsJunk As Boolean = True
    Public MoveItem As Boolean = True

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim a As String
            Dim c As String

            ' Each of the four flag combinations picks its own phrase. For example, IsJunk False
            ' with MoveItem True gives "(Is Not Junk) (Unblock Sender & Move To Inbox)" after the
            ' class description.
            If IsJunk = True Then
                If MoveItem = True Then
                    c = "Block Sender & Move To Junk Folder"
                Else
                    c = "Block Sender & Do Not Move To Junk Folder"
                End If
            Else
                If MoveItem = True Then
                    c = "Unblock Sender & Move To Inbox"
                Else
                    c = "Unblock Sender & Do Not Move"
                End If
            End If

            a = Core.MarkupClassDesc(ClassDesc, Condition)
            a = a & Core.MarkUp(IIf(IsJunk = True, "(Is Junk)", "(Is Not Junk)"), Core.SyntaxColor.Param2)
            a = a & " " & Core.MarkUp("(" & c & ")", Core.SyntaxColor.Param2)
            a = a & "</TextBlock>"

            Return a
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim oxml As New clsXML

                oxml.Append(ClassName, "Class")
                oxml.Append(ID, "ID")
                oxml.Append(Enabled, "Enabled")
                oxml.Append(EWSUrl, "EWSUrl")
                oxml.Append(EWSUsername, "EWSUsername")
                oxml.AppendPassword(EWSPassword, "EWSPassword")
                oxml.Append(IsJunk, "IsJunk")
                oxml.Append(MoveItem, "MoveItem")
                oxml.AppendXML(Condition, "Condition")

                Return oxml.GetXML()

            Catch
                Call Core.SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(value As String)

            Try
                Dim x As New clsXML

                x.XML = value

                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(EWSUrl, "EWSUrl")
                x.Extract(EWSUsername, "EWSUsername")
                x.Extract(EWSPassword, "EWSPassword", False, True)
                ' If the document lacks IsJunk or MoveItem, what these fields end up holding
                ' depends on clsXML.Extract; the True initializers apply only to a new object.
                x.Extract(IsJunk, "IsJunk")
                x.Extract(MoveItem, "MoveItem")
                x.Extract(Condition, "Condition", True)

            Catch
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set

    End Property

    Public Sub New()
        ClassName = "ExchangeJunk"
        ClassDesc = "Mark Current Message As Junk"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
