' Holds the settings for an action that reads or sets a mailbox's Exchange out-of-office status.
' The fields are the server URL, credentials, target address, a numeric state, a date range,
' internal and external reply texts, and an optional variable to assign a result to.
' ActionDescription and XML both work from these same public fields. XML serializes them as named
' elements after a leading "Class" element and restores them by the same names, while the
' constructor seeds ID from Core.UniqueKey.
Imports Chilkat

Public Class clsActionExOOFS
    Public ID As String
    Public ClassName As String = "ExchangeOutOfOffice"
    Public ClassDesc As String = "Get/Set Exchange Out Of Office Status"
    Public Enabled As Boolean = True
    Public Condition As String
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String
    Public Email As String
    Public State As Int16
    Public FromDate As String
    Public ToDate As String
    ''' <summary>
    ''' New actions start with this internal reply text; assigning XML extracts the stored value
    ''' over it.
    ''' </summary>
    Public InternalMessage As String = "I am currently out of the office."
    Public ExternalMessage As String
    Public AssignTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ' State 3 is labelled "Get" and every other value "Set", so State 0 shows "Set". The
            ' assign clause appears only when AssignTo has characters, and because Len of Nothing
            ' is 0 an unset AssignTo also omits it. VB's IIf evaluates both branches, so MarkUp
            ' for the clause runs even when its result is discarded.
            Dim strReturn As String = Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(IIf(State = 3, "Get", "Set"), Core.SyntaxColor.Param1, False) &
                Core.MarkUp(Email, Core.SyntaxColor.Param2, False) & IIf(Len(AssignTo) > 0, Core.MarkUp("(Assign To " & AssignTo & ")", Core.SyntaxColor.AssignToColor, False), "") &
            " On " & Core.MarkUp(EWSUrl, Core.SyntaxColor.Param3, False)


            strReturn &= "</TextBlock>"
            Return strReturn
        End Get
    End Property

    Public Sub New()
        ID = Core.UniqueKey()
    End Sub

    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Enabled, "Enabled")
                oXML.Append(EWSUrl, "EWSUrl")
                oXML.Append(EWSUsername, "EWSUsername")
                oXML.AppendPassword(EWSPassword, "EWSPassword")
                oXML.Append(Email, "Email")
                ' State is stored as its Int16 number, and ActionDescription treats 3 as the read
                ' case, so saved values depend on that numbering staying fixed.
                oXML.Append(State, "State")
                oXML.Append(FromDate, "FromDate")
                oXML.Append(ToDate, "ToDate")
                oXML.Append(InternalMessage, "InternalMessage")
                oXML.Append(ExternalMessage, "ExternalMessage")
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
                ' The "Class" element written by the getter is not extracted here, so ClassName
                ' keeps its field default.
                oXML.Extract(ID, "ID")
                oXML.Extract(Enabled, "Enabled")
                oXML.Extract(EWSUrl, "EWSUrl")
                oXML.Extract(EWSUsername, "EWSUsername")
                oXML.Extract(EWSPassword, "EWSPassword", False, True)
                oXML.Extract(Email, "Email")
                oXML.Extract(State, "State")
                oXML.Extract(FromDate, "FromDate")
                oXML.Extract(ToDate, "ToDate")
                oXML.Extract(InternalMessage, "InternalMessage")
                oXML.Extract(ExternalMessage, "ExternalMessage")
                oXML.Extract(AssignTo, "AssignTo")
                oXML.Extract(Condition, "Condition", True)

            Catch
                Core.SystemError(ClassName & ".setXML")
            End Try
        End Set
    End Property

End Class
