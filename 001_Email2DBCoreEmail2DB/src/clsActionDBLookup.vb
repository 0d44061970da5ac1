''' <summary>
''' Holds the settings for an action that runs a select statement on a connection, together with a
''' FieldAssignments XML fragment. These are stored and restored as XML through clsXML.
''' ActionDescription shows only the select statement.
''' </summary>
Public Class clsActionDBLookup
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String
	Public SQLSelectStatement As String
	Public ConnectionString As String
	Public TimeOut As Short
	Public FieldAssignments As String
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
				' FieldAssignments and Condition are nested XML written with AppendXML. The setter
				' reads them with Extract's third argument True, so both sides must keep matching.
				oXML.AppendXML(FieldAssignments, "FieldAssignments")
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
				oXML.Extract(ConnectionString, "ConnectionString", False, True)
				oXML.Extract(SQLSelectStatement, "SQLSelectStatement")
				oXML.Extract(TimeOut, "TimeOut")
				oXML.Extract(FieldAssignments, "FieldAssignments", True)
				oXML.Extract(Condition, "Condition", True)
			Catch
				' After a failure the fields extracted so far keep their new values and the rest
				' are unchanged.
				SystemError(ClassName & ".setXML", "")
			End Try
		End Set
	End Property
#End Region
	Public ReadOnly Property ActionDescription() As String
		Get
			Dim sDesc As String = MarkupClassDesc(ClassDesc, Condition)
			sDesc &= MarkUp(SQLSelectStatement, SyntaxColor.Param1)
			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "DatabaseLookup"
		ClassDesc = "Lookup From A Database"
		ID = UniqueKey()
		Enabled = True
		TimeOut = 30
	End Sub
End Class
