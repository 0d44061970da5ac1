' Holds an action that updates an Excel file named by FileName, with optional sending to
' recipients, a send frequency and a clear flag. It converts these settings to display markup and
' to XML through clsXML. Only FileName, plus SendTo when Send is True, appear in the description;
' SendFreq and SendClear are only stored.
Imports System.IO

Public Class clsActionExcel

    'Core Settings
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    'Settings
    Public FileName As String

    Public Send As Boolean
    Public SendTo As String
    Public SendFreq As Short
    Public SendClear As Boolean


    Public ReadOnly Property ActionDescription() As String
        Get
            ' On Error Resume Next skips any line that fails, so the description can come back
            ' missing parts instead of raising an error.
            On Error Resume Next
            Dim a As String

            a = Core.MarkupClassDesc(ClassDesc, Condition)
            a = a & Core.MarkUp(FileName, Core.SyntaxColor.Param1)
            If Send = True Then
                a = a & " Send To" & Core.MarkUp(SendTo, Core.SyntaxColor.Param2)
            End If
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
                oxml.Append(FileName, "FileName")
                oxml.Append(Send, "Send")
                oxml.Append(SendClear, "SendClear")
                ' SendFreq is a Short, so the stored value must fit that range when it is read
                ' back.
                oxml.Append(SendFreq, "SendFreq")
                oxml.Append(SendTo, "SendTo")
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
                x.Extract(FileName, "FileName")
                x.Extract(Send, "Send")
                x.Extract(SendClear, "SendClear")
                x.Extract(SendFreq, "SendFreq")
                x.Extract(SendTo, "SendTo")
                x.Extract(Condition, "Condition", True)

            Catch
                Call Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set

    End Property

    Public Sub New()
        ClassName = "Excel"
        ClassDesc = "Update Excel File"
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class
