''' <summary>
''' Holds the settings of an FTP upload action and turns them into a marked-up one-line preview, an
''' XML string, and readable text for connection failure codes. The XML getter and setter use the
''' same element names, so each value is read back from the element it was written to. The setter
''' also adds trailing separators to both folders, so the preview's folder-and-mask joins give paths
''' such as C:\out\*.pdf. A new instance gets a fresh ID and starts with Enabled and ShowProgress
''' on.
''' </summary>
Public Class clsActionFTP
	Public ID As String
	Public ClassName As String = "FTP"
	Public ClassDesc As String = "Upload FTP Files"
	Public Enabled As Boolean
	Public Condition As String
	Public HostName As String
	Public Username As String
	Public Password As String
	Public RemoteDir As String
	Public UploadDir As String
	Public UploadMask As String
	Public WaitForCompletion As Boolean
	Public CreateRemoteFolder As Boolean
	Public Passive As Boolean = True
	Public ShowProgress As Boolean
	Public Sub New()
		ID = UniqueKey()
		Enabled = True
		ShowProgress = True
	End Sub

	Public ReadOnly Property ActionDescription() As String
		Get
			' With On Error Resume Next, a failing step is skipped and the rest of the preview is
			' still built and returned.
			On Error Resume Next
			Dim Preview As String
			Preview = MarkupClassDesc(ClassDesc, Condition)
			' An empty UploadDir falls back to Attachments, with a backslash only when a mask
			' follows. For example, mask *.pdf gives Attachments\*.pdf, and an empty mask gives
			' Attachments.
			Preview &= " " & MarkUp(IIf(Len(UploadDir) = 0, "Attachments" & IIf(Len(UploadMask) > 0, "\", ""), UploadDir) & UploadMask, SyntaxColor.Param1)
			Preview &= " To " & MarkUp(HostName, SyntaxColor.Param1)
			Preview &= MarkUp( " " & RemoteDir & UploadMask, SyntaxColor.Param2)
			Preview &= "</TextBlock>"
			Return Preview
		End Get
	End Property

	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				' ClassName is written under Class, but the setter never reads it back, so it
				' keeps its initial value FTP.
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.Append(HostName, "HostName")
				oXML.Append(Username, "UserName")
				' The password is written with AppendPassword and read back by the Extract call
				' with extra flags in the setter, so the two calls must change together.
				oXML.AppendPassword(Password, "Password")
				oXML.Append(RemoteDir, "RemoteDir")
				oXML.Append(UploadDir, "UploadDir")
				oXML.Append(UploadMask, "UploadMask")
				oXML.Append(WaitForCompletion, "WaitForCompletion")
				oXML.Append(CreateRemoteFolder, "CreateRemoteFolder")
				oXML.Append(Passive, "Passive")
				oXML.Append(ShowProgress, "ShowProgress")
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
				xml.XML = value
				xml.Extract(ID, "ID")
				xml.Extract(Enabled, "Enabled")
				xml.Extract(HostName, "HostName")
				xml.Extract(Username, "UserName")
				xml.Extract(Password, "Password", False, True)
				xml.Extract(RemoteDir, "RemoteDir")
				xml.Extract(UploadDir, "UploadDir")
				xml.Extract(UploadMask, "UploadMask")
				xml.Extract(WaitForCompletion, "WaitForCompletion")
				xml.Extract(CreateRemoteFolder, "CreateRemoteFolder")
				xml.Extract(Passive, "Passive")
				xml.Extract(ShowProgress, "ShowProgress")
                xml.Extract(Condition, "Condition", True)

                ' C:\out becomes C:\out\ and /in becomes /in/, which the preview relies on when it
                ' appends UploadMask.
                If UploadDir.Length > 0 Then UploadDir = AppendToEndIfCharMissing(UploadDir, "\")
                If RemoteDir.Length > 0 Then RemoteDir = AppendToEndIfCharMissing(RemoteDir, "/")

            Catch ex As Exception
				SystemError(ClassName & ".setXML", "")
			End Try
		End Set
	End Property

	''' <summary>
	''' Codes 100 to 105 share one SSL message, and any unlisted code falls to Case Else, so 42
	''' yields "Error code 42".
	''' </summary>
	Public ReadOnly Property ConnectFailReason(Code As Short) As String
		Get
			On Error Resume Next
			Select Case Code
				Case 1
					Return "No Host Name"

				Case 2
					Return "DNS Lookup Failed"

				Case 3
					Return "DNS Timeout"

				Case 4
					Return "Aborted By Application"

				Case 5
					Return "Internal Failure"

				Case 6
					Return "Connect Timeout"

				Case 7
					Return "Connect Rejected"

				Case 100 To 105
					Return "SSL Handshake Error"

				Case 200
					Return "Connected, but failed to receive greeting from FTP server"

				Case 201
					Return "Failed to do AUTH TLS or AUTH SSL"

				Case 300
					Return "asynch op in progress"

				Case 301
					Return "Login failed"

				Case Else
					Return "Error code " & Code

			End Select

		End Get
	End Property

End Class
