''' <summary>
''' Holds the settings of a Google Drive download action together with its own clsOAUTH2 object. The
''' XML getter nests that object's XML under an OAuth2 element, and the setter hands it back to the
''' object, so the account settings are saved with the action. Result, HasError, FileList, the
''' profile URLs and the return fields are not written to XML and last only as long as the instance.
''' </summary>
Public Class clsActionGoogleGet
	Public ID As String
	Public ClassName As String = "GoogleDriveDownload"
	Public ClassDesc As String = "Download From Google Drive"
	Public Enabled As Boolean
	Public HasError As Boolean
	Public Condition As String
	Public Result As String
	Public callback As String
	Public OAuth2 As clsOAUTH2
	Public UserID As String = ""
	Public ScreenName As String
	Public AssignTo As String
	Public Cache As Boolean
	Public GetFromFile As String
	Public SaveToFolder As String
	Public UserProfileUrl As String
	Public UserProfileImgUrl As String
	Public GetFromFileId As String
	Public ReturnXml As String
	Public ExtraReturnXml As String
	Public FileList As New Collection()

	Public Sub New()
		ID = UniqueKey()
		Enabled = True
		OAuth2 = New clsOAUTH2()
		' ClassName's initializer has already run before the constructor body, so the OAuth2
		' object is tagged GoogleDriveDownload.
		OAuth2.ActionName = ClassName

	End Sub

	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.Append(UserID, "UserID")
				oXML.Append(ScreenName, "ScreenName")
				oXML.Append(SaveToFolder, "SaveToFolder")
				oXML.Append(Cache, "Cache")
				oXML.Append(GetFromFile, "GetFromFile")
				oXML.Append(AssignTo, "AssignTo")
				oXML.AppendXML(Me.OAuth2.XML, "OAuth2")
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML

			Catch ex As Exception
				SystemError(ClassName & ".getXML", "")
				Return ""
			End Try
		End Get
		Set(value As String)
			Try

				Dim xml As New clsXML
                ' Starting from an empty string lets the length test below work when the XML has
                ' no OAuth2 element.
                Dim OAuth2XML As String = ""

                xml.XML = value
				xml.Extract(ID, "ID")
				xml.Extract(Enabled, "Enabled")
				xml.Extract(UserID, "UserID")
				xml.Extract(ScreenName, "ScreenName")
				xml.Extract(SaveToFolder, "SaveToFolder")
				xml.Extract(Cache, "Cache")
				xml.Extract(GetFromFile, "GetFromFile")
				xml.Extract(AssignTo, "AssignTo")
				xml.Extract(OAuth2XML, "OAuth2", True)
				xml.Extract(Condition, "Condition", True)

                ' The OAuth2 object takes new XML only when the element had content; otherwise it
                ' keeps its current state.
                If OAuth2XML.Length > 0 Then OAuth2.XML = OAuth2XML

            Catch ex As Exception
				' Fields extracted before a failure keep their new values, and later ones keep
				' their old values.
				SystemError(ClassName & ".getXML", "")
			End Try
		End Set
	End Property

	Public ReadOnly Property ActionDescription() As String
		Get
			Dim Preview As String
			Preview = MarkupClassDesc(ClassDesc, Condition) & MarkUp(GetFromFile, SyntaxColor.Param1) & " From "
			Preview &= MarkUp(ScreenName, SyntaxColor.Param2) & " To "
			Preview &= MarkUp(SaveToFolder, SyntaxColor.Param2)
			' The assignment note is added only when AssignTo is set. For example, FileVar shows
			' as " (Assign To FileVar)".
			Preview &= IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor), "")
			Preview &= "</TextBlock>"
			Return Preview
		End Get
	End Property

End Class
