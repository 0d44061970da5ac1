''' <summary>
''' Holds only the common action settings (ID, Enabled and Condition) for a QuickBooks update
''' action. It round-trips them through XML with clsXML, and its description is the class
''' description alone.
''' </summary>
Public Class clsActionDBQB
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String

#Region "Get /Set XML"
	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML()
			Catch
				SystemError(ClassName & ".getXML", "")
				Return ""
			End Try
		End Get
		Set(ByVal Value As String)
			Try
				Dim oXML As New clsXML
				oXML.XML = Value
				oXML.Extract(ID, "ID")
				oXML.Extract(Enabled, "Enabled")
				oXML.Extract(Condition, "Condition", True)
				' Clears the parser's XML once the three values are extracted; oXML is local to
				' the setter.
				oXML.XML = ""
			Catch
				SystemError(ClassName & ".setXML", "")
			End Try
		End Set
	End Property
#End Region
	Public ReadOnly Property ActionDescription() As String
		Get
			Dim sDesc As String = MarkupClassDesc(ClassDesc, Condition)
			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "QuickBooks"
		ClassDesc = "Update Quickbooks"
		ID = UniqueKey()
		Enabled = True
	End Sub
End Class
