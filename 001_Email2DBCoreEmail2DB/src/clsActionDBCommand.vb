''' <summary>
''' Holds the settings for an action that runs one SQL command against a connection string, and
''' converts them to and from XML through clsXML. The XML getter writes every setting and the setter
''' reads them back by the same element names. ActionDescription builds a marked-up summary for
''' display. ClassName is written as "Class" but never read back, so it always keeps the
''' constructor's value.
''' </summary>
Public Class clsActionDBCommand
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String
	Public ConnectionString As String
	Public TimeOut As Short
	Public SQL As String
	Public CommandType As Short
	Public Parameters As String

#Region "Get /Set XML"
	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				' The connection string goes out through AppendPassword and comes back through
				' Extract with a fourth argument of True, so the two calls must stay paired.
				oXML.AppendPassword(ConnectionString, "ConnectionString")
				oXML.Append(SQL, "SQL")
				oXML.Append(CommandType, "CommandType")
				oXML.Append(TimeOut, "TimeOut")
				oXML.AppendXML(Parameters, "Parameters")
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML()
			Catch
				' On any failure the error is reported and an empty string is returned instead of
				' partial XML.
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
				oXML.Extract(ConnectionString, "ConnectionString", False, True)
				oXML.Extract(SQL, "SQL")
				oXML.Extract(CommandType, "CommandType")
				oXML.Extract(TimeOut, "TimeOut")
				oXML.Extract(Parameters, "Parameters", True)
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
			sDesc &= MarkUp(SQL, SyntaxColor.Param1) & " On " & MarkUp(ConnectionString, SyntaxColor.Param2)
			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "DatabaseCommand"
		ClassDesc = "Execute A Database Command"
		ID = UniqueKey()
		Enabled = True
		CommandType = 1
		TimeOut = 30
	End Sub
End Class
