''' <summary>
''' Holds the settings for an action that updates a database with custom select, main and update SQL
''' statements, optionally carried out at a named client computer. The settings are serialized to
''' XML through clsXML. The setter reads back every element the getter writes except Class, so
''' ClassName keeps its constructor value. ActionDescription shows the connection string plus an
''' update-at-client note.
''' </summary>
Public Class clsActionDBCustom
	Public ID As String
	Public ClassName As String
	Public ClassDesc As String
	Public Enabled As Boolean
	Public Condition As String
	Public SQLStatement As String
	Public SQLSelectStatement As String
	Public SQLUpdateStatement As String
	Public ConnectionString As String
	Public TimeOut As Short
	Public SQLDialect As Short
	Public ClientUpdate As Boolean
	Public ClientUpdateComputerName As String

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
				oXML.Append(SQLStatement, "SQLStatement")
				oXML.Append(SQLUpdateStatement, "SQLUpdateStatement")
				oXML.Append(SQLDialect, "SQLDialect")
				oXML.Append(TimeOut, "TimeOut")
				oXML.Append(ClientUpdate, "ClientUpdate")
				oXML.Append(ClientUpdateComputerName, "ClientUpdateComputerName")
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
				' If any Extract throws, the fields read before it keep their new values and the
				' rest keep their old ones.
				oXML.Extract(ConnectionString, "ConnectionString", False, True)
				oXML.Extract(SQLSelectStatement, "SQLSelectStatement")
				oXML.Extract(SQLStatement, "SQLStatement")
				oXML.Extract(SQLUpdateStatement, "SQLUpdateStatement")
				oXML.Extract(SQLDialect, "SQLDialect")
				oXML.Extract(TimeOut, "TimeOut")
				oXML.Extract(ClientUpdate, "ClientUpdate")
				oXML.Extract(ClientUpdateComputerName, "ClientUpdateComputerName")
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
			' IIf evaluates both branches, and Len of an empty or Nothing name is 0. With
			' ClientUpdate True and ClientUpdateComputerName "NODE1" this appends " (Update At
			' Client: NODE1)". With an empty name it appends just " (Update At Client)", and with
			' ClientUpdate False it appends nothing.
			sDesc &= MarkUp(ConnectionString, SyntaxColor.Param1) & IIf(ClientUpdate, MarkUp(" (Update At Client" & IIf(Len(ClientUpdateComputerName) > 0, ": " & ClientUpdateComputerName, "") & ")", SyntaxColor.Param2), "")
			sDesc &= "</TextBlock>"
			Return sDesc
		End Get
	End Property
	Public Sub New()
		ClassName = "DatabaseUpdateCustom"
		ClassDesc = "Update A Database Using Custom SQL"
		ID = UniqueKey()
		Enabled = True
		' Under a hosted licence the action starts out running at the client, named by the
		' licence's node name.
		If MyLicence.Hosted Then
			ClientUpdate = True
			ClientUpdateComputerName = MyLicence.NodeName
		End If
	End Sub
End Class
