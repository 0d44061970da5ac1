''' <summary>
''' Holds the settings of a rule action that updates an Exchange contact through an EWS endpoint,
''' renders them as one line of display markup, and saves or loads them as XML through clsXML. The
''' constructor fixes ClassName and ClassDesc and draws a fresh ID. Setting XML then overwrites ID,
''' Enabled, the connection fields, FieldAssignments and Condition. ClassName is written as the
''' "Class" element but is never read back.
''' </summary>
Public Class clsActionExContact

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
    Public FieldAssignments As String

    Public ReadOnly Property ActionDescription() As String
        Get
            Dim a As String

            a = Core.MarkupClassDesc(ClassDesc, Condition)
            a = a & " On " & Core.MarkUp(EWSUrl, Core.SyntaxColor.Param3)
            ' Only the closing tag is added here; the opening TextBlock tag is expected to come
            ' from MarkupClassDesc, so the two must stay in step.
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
                oxml.Append(FieldAssignments, "FieldAssignments")
                oxml.AppendXML(Condition, "Condition")

                Return oxml.GetXML()

            Catch
                ' On any failure the error is reported, and an empty string is returned instead of
                ' a partial document.
                Call Core.SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)

            Try
                Dim oxml As New clsXML
                oxml.XML = value

                oxml.Extract(ID, "ID")
                oxml.Extract(Enabled, "Enabled")
                oxml.Extract(EWSUrl, "EWSUrl")
                oxml.Extract(EWSUsername, "EWSUsername")
                oxml.Extract(EWSPassword, "EWSPassword", False, True)
                oxml.Extract(FieldAssignments, "FieldAssignments")
                oxml.Extract(Condition, "Condition", True)

            Catch
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try

        End Set

    End Property

    Public Sub New()
        ClassName = "ExchangeContact"
        ClassDesc = "Update Exchange Contact"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
