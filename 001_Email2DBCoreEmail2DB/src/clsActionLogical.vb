' Represents one flow-control step of an action list: If, Else, End If, End Processing, Label, Go
' To, Next Loop or Exit Loop, selected by the numeric LogicalType. ClassName and ClassDesc map
' that number to a stored tag and a display title. LogicalTypeString renders the step as plain
' text or as coloured inline markup, and ActionDescription wraps that markup in a TextBlock. The
' XML property saves the fields through clsXML, with ClassName written under the Class tag, and
' restores them from the same tags.
Imports System.Xml


Public Class clsActionLogical
    Public ID As String
    Public Condition As String
    Public Enabled As Boolean
    ''' <summary>
    ''' LogicalType codes are 1 If, 2 Else, 3 End If, 4 End Processing, 5 Label, 6 Go To, 7 Next
    ''' Loop and 8 Exit Loop; the constructor starts every new step as 1.
    ''' </summary>
    Public LogicalType As Int16
    ''' <summary>
    ''' LabelName is used only by types 5 and 6: a Label renders as its name followed by a colon,
    ''' and a Go To names its target.
    ''' </summary>
    Public LabelName As String

    Public Sub New()
        ID = UniqueKey()
        Enabled = True
        LogicalType = 1
    End Sub

    Public ReadOnly Property ClassName() As String
        Get
            Dim result As String
            ' Codes outside 1–8 fall back to the generic name Logical; the XML getter saves this
            ' value under Class.
            Select Case LogicalType
                Case 1
                    result = "If"
                Case 2
                    result = "Else"
                Case 3
                    result = "EndIf"
                Case 4
                    result = "End"
                Case 5
                    result = "Label"
                Case 6
                    result = "GoTo"
                Case 7
                    result = "NextLoop"
                Case 8
                    result = "ExitLoop"
                Case Else
                    result = "Logical"
            End Select

            Return result
        End Get
    End Property

    Public ReadOnly Property ClassDesc() As String
        Get
            Dim result As String
            ' Type 1 has no case of its own, so it shares the Else branch with any unknown code
            ' and both read If Block.
            Select Case LogicalType
                Case 2
                    result = "Else"
                Case 3
                    result = "End If"
                Case 4
                    result = "End Processing"
                Case 5
                    result = "Label"
                Case 6
                    result = "Go To Label"
                Case 7
                    result = "Next Loop"
                Case 8
                    result = "Exit Loop"
                Case Else
                    result = "If Block"
            End Select

            Return result
        End Get
    End Property

    Public ReadOnly Property ActionDescription As String
        Get
            Return "<TextBlock VerticalAlignment='Center'>" + Me.LogicalTypeString(True) + "</TextBlock>"
        End Get
    End Property

    Public ReadOnly Property LogicalTypeString(Optional UseMarkUp As Boolean = False) As String
        Get
            ' A failing assignment is skipped. For a code outside 1–8 no case matches, so the
            ' property returns Nothing.
            On Error Resume Next

            Select Case LogicalType
                Case 1
                    LogicalTypeString = ConditionFullText(Condition, UseMarkUp, False)
                Case 2
                    LogicalTypeString = IIf(UseMarkUp, "<Bold><Run Foreground='" + SyntaxColor.IfBlock + "' Text='Else'/></Bold>", "Else")
                Case 3
                    LogicalTypeString = IIf(UseMarkUp, "<Bold><Run Foreground='" + SyntaxColor.IfBlock + "' Text='End If '/></Bold>", "End If")
                Case 4
                    ' Types 4, 6 and 8 may carry a condition, which is rendered in front of the
                    ' keyword. IIf evaluates both arguments, so ConditionFullText is called even
                    ' when Condition is empty, and its result is then dropped.
                    LogicalTypeString = IIf(Len(Condition) > 0, ConditionFullText(Condition, UseMarkUp, False), "") & IIf(UseMarkUp, "<Bold><Run Foreground='" + SyntaxColor.IfBlock + "' Text='End Processing '/></Bold>", "End Processing")
                Case 5
                    ' With LabelName "Retry", the plain form is "Retry:".
                    LogicalTypeString = IIf(UseMarkUp, "<Run Foreground='" + SyntaxColor.Label + "' Text='" + Me.LabelName + ":'/>", Me.LabelName + ":")
                Case 6
                    ' With LabelName "Retry" and no condition, the plain form is "Go To Retry".
                    LogicalTypeString = IIf(Len(Condition) > 0, ConditionFullText(Condition, UseMarkUp, False), "") & IIf(UseMarkUp, "<Bold><Run Foreground='" + SyntaxColor.IfBlock + "' Text='Go To ' /></Bold><Run Foreground='" + SyntaxColor.Label + "' Text='" + Me.LabelName + "' />", "Go To " + Me.LabelName)
                Case 7
                    LogicalTypeString = IIf(UseMarkUp, "<Bold><Run Foreground='" + SyntaxColor.IfBlock + "' Text='Next Loop '/></Bold>", "Next Loop")
                Case 8
                    LogicalTypeString = IIf(Len(Condition) > 0, ConditionFullText(Condition, UseMarkUp, False), "") & IIf(UseMarkUp, "<Bold><Run Foreground='" + SyntaxColor.IfBlock + "' Text='Exit Loop '/></Bold>", "Exit Loop")
            End Select
        End Get
    End Property

    Public Property XML() As String
        Get
            Try
                Dim obj As New clsXML

                obj.Append(ClassName, "Class")
                obj.Append(ID, "ID")
                obj.Append(LogicalType, "LogicalType")
                obj.Append(LabelName, "LabelName")
                ' Condition is the one field written with AppendXML and read back with the third
                ' Extract argument set to True, unlike the plain values around it.
                obj.AppendXML(Condition, "Condition")
                obj.Append(Enabled, "Enabled")
                Return obj.GetXML
            Catch
                ' On failure the error is reported and an empty string is returned instead of
                ' partial XML.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim obj As New clsXML

                ' Class is not read back; ClassName is recomputed from the restored LogicalType.
                obj.XML = Value
                obj.Extract(ID, "ID", False, False)
                obj.Extract(LogicalType, "LogicalType", False, False)
                obj.Extract(LabelName, "LabelName", False, False)
                obj.Extract(Condition, "Condition", True, False)
                ' A step saved before Enabled was stored stays enabled.
                If Not obj.Extract(Enabled, "Enabled", False, False) Then Enabled = True
            Catch
                ' Fields extracted before a failure keep their new values, and the rest keep what
                ' they had.
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property
End Class
