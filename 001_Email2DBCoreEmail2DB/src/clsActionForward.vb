''' <summary>
''' Stores the settings of a forward-message action and renders them as a marked-up preview and as
''' XML. The XML getter and setter use matching element names, and a new instance gets a fresh ID
''' and starts enabled.
''' </summary>
Public Class clsActionForward
	Public ID As String
	Public ClassName As String = "Forward"
	Public ClassDesc As String = "Forward Original Message"
	Public Enabled As Boolean
	Public Condition As String
	Public EmailForwardTo As String
	Public EmailForwardSubject As String
	Public EmailForwardPlusAttach As String
	Public Sub New()
		ID = UniqueKey()
		Enabled = True
	End Sub
	Public ReadOnly Property ActionDescription() As String
		Get
			Dim preview As String

			preview = MarkupClassDesc(ClassDesc, Condition)
			preview &= " To " & MarkUp(EmailForwardTo, SyntaxColor.Param1)
			' The subject is wrapped in literal double quotes, so Invoice shows as "Invoice" after
			' a space.
			preview &= MarkUp(" """ & EmailForwardSubject & """", SyntaxColor.Param2)
			preview &= "</TextBlock>"
			Return preview
		End Get
	End Property

	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.Append(EmailForwardPlusAttach, "EmailForwardPlusAttach")
				oXML.Append(EmailForwardSubject, "EmailForwardSubject")
				oXML.Append(EmailForwardTo, "EmailForwardTo")
				' Condition is written with AppendXML and read back in the setter with the
				' matching True flag.
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML

			Catch ex As Exception
				' A failure is reported and yields an empty string instead of partial XML.
				SystemError(ClassName & ".getXML", "")
				Return ""
			End Try
		End Get
		Set(value As String)
			Try

				Dim xml As New clsXML
				xml.XML = value
				xml.Extract(ID, "ID")
				xml.Extract(Enabled, "Enabled")
				xml.Extract(EmailForwardPlusAttach, "EmailForwardPlusAttach")
				xml.Extract(EmailForwardSubject, "EmailForwardSubject")
				xml.Extract(EmailForwardTo, "EmailForwardTo")
				xml.Extract(Condition, "Condition", True)

			Catch ex As Exception
				' Fields extracted before a failure keep their new values, and later ones keep
				' their old values.
				SystemError(ClassName & ".setXML", "")
			End Try
		End Set
	End Property

End Class
