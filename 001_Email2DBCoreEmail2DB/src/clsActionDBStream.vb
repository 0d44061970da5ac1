''' <summary>
''' Holds the settings for an action that saves message attachments to a database. The settings are
''' a select statement, a connection string, an attachment mask, the target field names for the
''' stream and the attachment name, an AddNew flag and field assignments. The getter and setter map
''' each field to an XML element of the same name through clsXML. ActionDescription summarizes the
''' statement, mask and stream field.
''' </summary>
Public Class clsActionDBStream
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String
	Public SQLSelectStatement As String
	Public ConnectionString As String
	Public TimeOut As Short
	Public AttachmentMask As String
	Public FieldAssignments As String
	Public AttachmentNameToField As String
	Public StreamToField As String
	Public AddNew As Boolean

#Region "Get /Set XML"
	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.AppendPassword(ConnectionString, "ConnectionString")
				oXML.Append(SQLSelectStatement, "SQLSelectStatement")
				oXML.Append(TimeOut, "TimeOut")
				oXML.Append(AddNew, "AddNew")
				oXML.Append(AttachmentMask, "AttachmentMask")
				oXML.Append(AttachmentNameToField, "AttachmentNameToField")
				oXML.Append(StreamToField, "StreamToField")
				oXML.AppendXML(FieldAssignments, "FieldAssignments")
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML()
			Catch
				SystemError(ClassName & ".getXML", "")
				Return ""
			End Try
		End Get
		Set(ByVal Value As String)
			' The setter never reads Class, so ClassName always stays "DatabaseStream".
			Try
				Dim oXML As New clsXML
				oXML.XML = Value
				oXML.Extract(ID, "ID")
				oXML.Extract(Enabled, "Enabled")
				oXML.Extract(ConnectionString, "ConnectionString", False, True)
				oXML.Extract(SQLSelectStatement, "SQLSelectStatement")
				oXML.Extract(TimeOut, "TimeOut")
				oXML.Extract(AddNew, "AddNew")
				oXML.Extract(AttachmentMask, "AttachmentMask")
				oXML.Extract(AttachmentNameToField, "AttachmentNameToField")
				oXML.Extract(StreamToField, "StreamToField")
				oXML.Extract(FieldAssignments, "FieldAssignments", True)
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
			' With the default mask and StreamToField "Doc", this reads as the select statement
			' followed by " Save *.* To Doc", with the mask and field coloured differently.
			sDesc &= MarkUp(SQLSelectStatement, SyntaxColor.Param1) & " Save " & MarkUp(AttachmentMask, SyntaxColor.Param1) & " To " & MarkUp(StreamToField, SyntaxColor.Param2)
			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "DatabaseStream"
		ClassDesc = "Save Attachments To A Database"
		ID = UniqueKey()
		Enabled = True
		' The defaults are a mask of *.* and a TimeOut of 60, double the 30 set by the command and
		' lookup actions.
		AttachmentMask = "*.*"
		TimeOut = 60
		AddNew = True
	End Sub
End Class
