''' <summary>
''' Holds the settings for an action that adds keywords to the message store, limited by a Top
''' count, and round-trips them through XML with clsXML. ActionDescription renders the keyword text,
''' adding the limit only when one is set.
''' </summary>
Public Class clsActionDBKeywords
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String
	Public Keywords As String
	Public Top As Short

#Region "Get / Set XML"
	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.Append(Keywords, "Keywords")
				oXML.Append(Top, "Top")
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
				oXML.Extract(Keywords, "Keywords")
				oXML.Extract(Top, "Top")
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
			' The limit is shown only when Top is above zero. The default of 20 appends " (Top
			' 20)", while 0 or a negative value appends nothing.
			sDesc &= MarkUp(Keywords, SyntaxColor.Param1) & IIf(Top > 0, MarkUp(" (Top " & CInt(Top) & ")", SyntaxColor.Param2), "")

			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "AddKeywords"
		ClassDesc = "Add Message Store Keywords"
		ID = UniqueKey()
		Enabled = True
		' The default keyword text is a percent-delimited token and is stored literally.
		Keywords = "%msg_wordindexsorted%"
		Top = 20
	End Sub
End Class
