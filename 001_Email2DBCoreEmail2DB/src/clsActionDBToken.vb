''' <summary>
''' Holds the settings for an action that updates the message store count for a token, with a value
''' and an optional AssignResultTo target. It converts them to and from XML with clsXML.
''' ActionDescription renders them as an assignment.
''' </summary>
Public Class clsActionDBToken
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String
	Public TokenName As String
	Public Value As String
	Public AssignResultTo As String
#Region "Get /Set XML"

	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.Append(TokenName, "TokenName")
				oXML.Append(Value, "Value")
				oXML.Append(AssignResultTo, "AssignResultTo")
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML()
			Catch
				SystemError(ClassName & ".getXML", "")
				Return ""
			End Try
		End Get
		Set(ByVal sXML As String)
			' The parameter is named sXML rather than Value because a parameter named Value would
			' hide the Value field, and the Extract(Value, ...) call below must reach the field.
			Try
				Dim oXML As New clsXML
				oXML.XML = sXML
				oXML.Extract(ID, "ID")
				oXML.Extract(Enabled, "Enabled")
				oXML.Extract(TokenName, "TokenName")
				oXML.Extract(Value, "Value")
				oXML.Extract(AssignResultTo, "AssignResultTo")
				oXML.Extract(Condition, "Condition", True)
			Catch
				SystemError(ClassName & ".setXML", "")
			End Try
		End Set
	End Property
#End Region
	Public ReadOnly Property ActionDescription() As String
		Get
			Dim sDesc As String = MarkupClassDesc(ClassDesc, Condition)
			' The assign-result note appears only when AssignResultTo is non-empty. For example,
			' TokenName "invoice", Value "1" and AssignResultTo "total" give invoice = 1 (Assign
			' Result To total).
			sDesc &= MarkUp(TokenName, SyntaxColor.Param1) & " = " & MarkUp(Value, SyntaxColor.Param2) & IIf(Len(AssignResultTo) > 0, MarkUp(" (Assign Result To " & AssignResultTo & ")", SyntaxColor.AssignToColor), "")
			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "UpdateToken"
		ClassDesc = "Update Message Store Count For Token"
		ID = UniqueKey()
		Enabled = True
	End Sub
End Class
