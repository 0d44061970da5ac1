''' <summary>
''' Holds a find-and-replace action: the text to find, its replacement, the field to search, whether
''' to replace all matches, a start position, case sensitivity and an optional AssignTo target.
''' ActionDescription summarises these as markup. The XML property writes every field and reads each
''' one back by tag name. A new instance is enabled and gets a unique key.
''' </summary>
Public Class clsActionReplace

#Region "Standard 3.2 Action Class Properities"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ReadOnly Property ActionDescription() As String
        Get
            ' Find, replacement and field are always shown. The All and Case Sensitive notes
            ' appear only when those flags are set, and the AssignTo note only for a non-empty
            ' name. For example, Find "a", ReplaceWith "b", Field "Subject" with All set produces
            ' the class description followed by a With b In Subject (All).
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition) & _
                Core.MarkUp(Me.Find, Core.SyntaxColor.Param1, False) & _
                " With " & _
                Core.MarkUp(Me.ReplaceWith, Core.SyntaxColor.Param1, False) & _
                " In " & _
                Core.MarkUp(Me.Field, Core.SyntaxColor.Param1, False) & _
                IIf(Me.All = True, Core.MarkUp(" (All)", Core.SyntaxColor.Param2, False), "") & _
                IIf(Me.CaseSensitive = True, Core.MarkUp(" (Case Sensitive)", Core.SyntaxColor.Param2, False), "") & _
                IIf(Len(Me.AssignTo) > 0, Core.MarkUp(" (Assign To " & Me.AssignTo & ")", Core.SyntaxColor.AssignToColor, False), "")
            ActionDescription &= "</TextBlock>"

        End Get

    End Property
#End Region

#Region "Class Specific Properities"
    Public Field As String
    Public Find As String
    Public ReplaceWith As String
    Public All As Boolean
    ''' <summary>
    ''' Start is an Int16, so it holds only -32768 to 32767; it is stored in the XML but not shown
    ''' in the description.
    ''' </summary>
    Public Start As Int16
    Public CaseSensitive As Boolean
    Public AssignTo As String
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.Field, "Field")
                oXML.Append(Me.Find, "Find")
                oXML.Append(Me.ReplaceWith, "ReplaceWith")
                oXML.Append(Me.All, "All")
                oXML.Append(Me.Start, "Start")
                oXML.Append(Me.CaseSensitive, "CaseSensitive")
                oXML.Append(Me.AssignTo, "AssignTo")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                Core.SystemError(Me.ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try

                Dim oXML As New clsXML
                oXML.XML = value

                ' The Class tag written by the getter is not read back, so ClassName keeps the
                ' value set in the constructor.
                oXML.Extract(Me.ID, "ID", False, False)
                oXML.Extract(Me.Enabled, "Enabled", False, False)
                oXML.Extract(Me.Field, "Field", False, False)
                oXML.Extract(Me.Find, "Find", False, False)
                oXML.Extract(Me.ReplaceWith, "ReplaceWith", False, False)
                oXML.Extract(Me.All, "All", False, False)
                oXML.Extract(Me.Start, "Start", False, False)
                oXML.Extract(Me.CaseSensitive, "CaseSensitive", False, False)
                oXML.Extract(Me.AssignTo, "AssignTo", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)

            Catch
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region

    Public Sub New()
        Me.ClassName = "Replace"
        Me.ClassDesc = "Find and Replace"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
    End Sub

End Class
