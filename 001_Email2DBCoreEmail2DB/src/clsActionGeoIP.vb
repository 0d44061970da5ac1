''' <summary>
''' Describes a GeoIP lookup action: the name or address to look up and the variable names that
''' receive the country, region, city and organization. It renders these as a marked-up preview and
''' writes and reads them as XML using the same element names in both directions. A new instance
''' gets a fresh ID and starts enabled.
''' </summary>
Public Class clsActionGeoIP
	Public ID As String
	Public ClassName As String = "GeoIP"
	Public ClassDesc As String = "GeoIP Lookup"
	Public Enabled As Boolean
	Public Condition As String
	Public DNSOrIP As String
	Public AssignCountryTo As String
	Public AssignRegionTo As String
	Public AssignCityTo As String
	Public AssignOrganizationTo As String
	Public Sub New()
		ID = UniqueKey()
		Enabled = True
	End Sub
	Public ReadOnly Property ActionDescription() As String
		Get
			Dim Preview As String
			Preview = MarkupClassDesc(ClassDesc, Condition) & MarkUp(DNSOrIP, SyntaxColor.Param1) & " Set "
			' Each assignment appears only when its target name is non-empty. With only
			' AssignCityTo set to Town, the preview after Set ends with " Town = City ".
			If Len(AssignCountryTo) > 0 Then Preview &= MarkUp(" " & AssignCountryTo & " = Country ", SyntaxColor.AssignToColor)
			If Len(AssignRegionTo) > 0 Then Preview &= MarkUp(" " & AssignRegionTo & " = Region ", SyntaxColor.AssignToColor)
			If Len(AssignCityTo) > 0 Then Preview &= MarkUp(" " & AssignCityTo & " = City ", SyntaxColor.AssignToColor)
			If Len(AssignOrganizationTo) > 0 Then Preview &= MarkUp(" " & AssignOrganizationTo & " = Organization ", SyntaxColor.AssignToColor)
			Preview &= "</TextBlock>"
			Return Preview
		End Get
	End Property

	Public Property XML() As String
		Get
			Try
				Dim oXML As New clsXML
				oXML.Append(ClassName, "Class")
				oXML.Append(ID, "ID")
				oXML.Append(Enabled, "Enabled")
				oXML.Append(DNSOrIP, "DNSOrIP")
				oXML.Append(AssignCountryTo, "AssignCountryTo")
				oXML.Append(AssignRegionTo, "AssignRegionTo")
				oXML.Append(AssignCityTo, "AssignCityTo")
				oXML.Append(AssignOrganizationTo, "AssignOrganizationTo")
				' Condition is written with AppendXML and read back with the True flag, which
				' keeps any nested markup intact.
				oXML.AppendXML(Condition, "Condition")
				Return oXML.GetXML

			Catch ex As Exception
				' On failure the error is reported and an empty string is returned.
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
				xml.Extract(DNSOrIP, "DNSOrIP")
				xml.Extract(AssignCountryTo, "AssignCountryTo")
				xml.Extract(AssignRegionTo, "AssignRegionTo")
				xml.Extract(AssignCityTo, "AssignCityTo")
				xml.Extract(AssignOrganizationTo, "AssignOrganizationTo")
				xml.Extract(Condition, "Condition", True)

			Catch ex As Exception
				' Fields extracted before a failure keep their new values, and later ones keep
				' their old values.
				SystemError(ClassName & ".setXML", "")
			End Try
		End Set
	End Property

End Class
