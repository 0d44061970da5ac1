''' <summary>
''' Holds the settings of a Google Drive upload action: file name, mask, inline and size settings,
''' target folder, rename and overwrite options, and its own clsOAUTH2 object. The XML getter and
''' setter handle the same elements in the same order. The nested OAuth2 XML is passed to that
''' object only when present. FileList, ExportList, Result, HasError and the profile and return
''' fields are never written to XML and exist only while the instance lives.
''' </summary>
Public Class clsActionGoogleUpload
	Public ID As String
	Public ClassName As String = "GoogleDriveUpload"
	Public ClassDesc As String = "Upload To Google Drive"
	Public Enabled As Boolean
	Public HasError As Boolean
	Public Condition As String
	Public Result As String
	Public callback As String
	Public OAuth2 As clsOAUTH2
	Public UserID As String = ""
	Public ScreenName As String
	Public AssignTo As String
	Public Mask As String
	Public MaxFileSize As Integer
	Public IncludeInline As Boolean
	Public FileName As String
	Public RenameTo As String
	Public SaveToFolder As String
	Public Overwrite As Boolean
	Public UserProfileUrl As String
	Public UserProfileImgUrl As String
	Public GetFromFileId As String
	Public FileList As New Collection()
	Public ExportList As New Collection()
	Public ReturnXml As String
	Public ExtraReturnXml As String

	Public Sub New()
		ID = UniqueKey()
		Enabled = True
		OAuth2 = New clsOAUTH2()
		' ClassName's initializer runs before this body, so the OAuth2 object is tagged
		' GoogleDriveUpload.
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
                oXML.Append(Overwrite, "Overwrite")
                oXML.Append(FileName, "FileName")
                oXML.Append(RenameTo, "RenameTo")
                oXML.Append(Mask, "Mask")
                oXML.Append(IncludeInline, "IncludeInline")
                oXML.Append(MaxFileSize, "MaxFileSize")
                oXML.Append(AssignTo, "AssignTo")
				' The OAuth2 object's own XML is nested here, so its settings are saved and
				' restored along with this action.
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
                ' Starting from an empty string lets the length test below work when the OAuth2
                ' element is absent.
                Dim OAuth2XML As String = ""

                xml.XML = value
				xml.Extract(ID, "ID")
				xml.Extract(Enabled, "Enabled")
				xml.Extract(UserID, "UserID")
				xml.Extract(ScreenName, "ScreenName")
                xml.Extract(SaveToFolder, "SaveToFolder")
                xml.Extract(Overwrite, "Overwrite")
                xml.Extract(FileName, "FileName")
                xml.Extract(RenameTo, "RenameTo")
                xml.Extract(Mask, "Mask")
                xml.Extract(IncludeInline, "IncludeInline")
                xml.Extract(MaxFileSize, "MaxFileSize")
                xml.Extract(AssignTo, "AssignTo")
                xml.Extract(OAuth2XML, "OAuth2", True)
                xml.Extract(Condition, "Condition", True)

                ' The OAuth2 object is replaced only when the element had content; otherwise the
                ' object made in the constructor keeps its state.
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
			Preview = MarkupClassDesc(ClassDesc, Condition) & MarkUp(FileName, SyntaxColor.Param1) & " To "
			Preview &= MarkUp(ScreenName, SyntaxColor.Param2)
			' The folder part appears only when SaveToFolder is set. For example, FileName *.pdf,
			' ScreenName Drive1 and an empty folder give "*.pdf To Drive1" after the description.
			Preview &= IIf(Len(SaveToFolder) > 0, " To " & MarkUp(SaveToFolder, SyntaxColor.Param2), "")
			' The assignment note is added only when AssignTo is set, for example " (Assign To
			' FileVar)".
			Preview &= IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor), "")
			Preview &= "</TextBlock>"
			Return Preview

		End Get
	End Property

End Class
