Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Web.UI.WebControls

Public Class validate
    Inherits System.Web.UI.Page

    Protected WithEvents lblTitle As System.Web.UI.HtmlControls.HtmlTitle
    Protected WithEvents MainStyleSheet As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents NonMobileStyles As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents RadCodeBlock1 As Telerik.Web.UI.RadCodeBlock
    Protected WithEvents RadScriptManager1 As Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadStyleSheetManager1 As Telerik.Web.UI.RadStyleSheetManager
    Protected WithEvents RadFormDecorator1 As Telerik.Web.UI.RadFormDecorator
    Protected WithEvents lblHeader As System.Web.UI.WebControls.Label
    Protected WithEvents PaneTop As Telerik.Web.UI.RadPane
    Protected WithEvents ConfirmationDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents TableSurvey As System.Web.UI.WebControls.Table
    Protected WithEvents SurveyBox As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rowCustom As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSubmit As Telerik.Web.UI.RadButton
    Protected WithEvents btnReject As Telerik.Web.UI.RadButton
    Protected WithEvents PaneMiddle As Telerik.Web.UI.RadPane
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents lblCopyright As System.Web.UI.WebControls.Label
    Protected WithEvents Email2DBLink As System.Web.UI.WebControls.HyperLink
    Protected WithEvents PaneBottom As Telerik.Web.UI.RadPane
    Protected WithEvents SplitterMain As Telerik.Web.UI.RadSplitter
    Protected WithEvents RadAjaxPanel1 As Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Filled from the EdgeQueue row by CheckHash, together with ValidateActionID, ValidateMessage
    ''' and UID. InitSession then uses AccountID and ValidateActionID to find the account and its
    ''' validation action.
    ''' </summary>
    Private AccountID As String
    Private ValidateActionID As String
    ''' <summary>
    ''' Stays empty when CheckHash finds no row. InitSession writes it into ConfirmationDiv as HTML.
    ''' </summary>
    Private ValidateMessage As String = ""
    ''' <summary>
    ''' Holds the row's UID after StripBrackets. Its MD5 hash in Base64 is what the hash part of the
    ''' id query value must match.
    ''' </summary>
    Private UID As String
    ''' <summary>
    ''' Parsed from the text before the first hyphen of the id query value. Every EdgeQueue read and
    ''' update on this page targets this record number.
    ''' </summary>
    Private RecordNo As Long
    Private ThisAccount As clsAccount
    Private ThisValidation As clsActionValidation
    ''' <summary>
    ''' Holds the XML fragment of the one survey field being parsed. ExtractSurveyFieldXML sets it
    ''' and ExtractTag searches it, so for each field the two must run in that order.
    ''' </summary>
    Private XML As String = ""
    Private Mobile As Boolean = False
    ''' <summary>
    ''' CheckHash opens this connection and leaves it open, so ValidateEdgeQueueMessage or
    ''' RejectEdgeQueueMessage can run their update on it and close it. Only one of the two
    ''' connections is created, chosen by DBServerType, and Page_Unload disposes whichever exists.
    ''' </summary>
    Private MetaSQLite As SQLiteConnection
    Private MetaSQLServer As SqlConnection

    ''' <summary>
    ''' Holds one survey field as parsed from the validation action's SurveyFieldsXML.
    ''' ExtractSurveyFieldXML fills the settings, the control change handlers later set Value, and
    ''' DoValidation sends Value back.
    ''' </summary>
    Private Structure tpField
        Dim XML As String
        Dim Name As String
        Dim Enabled As Boolean
        Dim Prompt As String
        Dim BuiltIn As Boolean
        Dim BuiltInField As String
        Dim FieldType As String
        Dim MaxLength As Integer
        Dim Password As Boolean
        Dim MultiLine As Boolean
        Dim MaxLines As Integer
        Dim Mask As String
        Dim DefaultValue As String
        Dim ChangeCase As Integer
        Dim ValidateRequired As Boolean
        Dim Validate As Boolean
        Dim ValidateType As Integer
        Dim ValidateLow As Integer
        Dim ValidateHigh As Integer
        Dim ValidateList As String
        Dim Value As String
        Dim AssignTo As String
    End Structure

    ''' <summary>
    ''' Indexed from 1 to NoSurveyFields with slot 0 unused, so field N matches the control ID
    ''' "fieldN".
    ''' </summary>
    Private SurveyFields() As tpField
    Private NoSurveyFields As Integer

    ''' <summary>
    ''' Page_PreInit calls this on each non-mobile request, postbacks included. It splits the id
    ''' query value into record number and hash, checks the hash against the stored row, and loads
    ''' the account and validation action. It then saves the keys in Session and either validates at
    ''' once or builds the survey and buttons.
    ''' </summary>
    Private Sub InitSession()
        Try
            Dim ID As String = ""
            Dim Hyphen As Integer = 0
            Dim RecNoHash As String = ""
            Try
                ' If the physical path cannot be read, RootPath is left empty and setup carries
                ' on.
                RootPath = Request.PhysicalApplicationPath
            Catch
                RootPath = ""
            End Try
            GetLanguage()
            If InitSettings(False) = False Then
                SetErrorText("Could not init settings")
                Return
            End If
            lblCopyright.Text = "&nbsp;&copy;&nbsp;Seldelio Software " & Now.Year.ToString
            lblTitle.Text = TextLabels.PageTitle
            lblHeader.Text = TextLabels.PageHeader

            Email2DBLink.Text = "Powered By Email2DB"
            Email2DBLink.NavigateUrl = "http://www.email2db.example"
            ' The value "test", in any case, only shows the test response and stops before any
            ' database access.
            ID = GetQS("id")
            If ID.ToLower = "test" Then
                ConfirmationDiv.InnerHtml = TextLabels.TestResponse
                Return
            End If
            If ID.Length > 0 Then
                ' For an id such as "42-abc" the hyphen is at position 3, so RecordNo is Val("42")
                ' = 42 and the hash is "abc". With no hyphen, RecordNo stays 0 and the hash stays
                ' empty, and CheckHash then looks up record 0 with an empty hash.
                Hyphen = InStr(1, ID, "-", CompareMethod.Binary)
                If Hyphen > 0 Then
                    RecordNo = Val(Mid(ID, 1, Hyphen - 1))
                    RecNoHash = Mid(ID, Hyphen + 1)
                End If
                ' CheckHash also opens the database connection and fills AccountID,
                ' ValidateActionID, ValidateMessage and UID, so every branch below relies on it
                ' having run first.
                If CheckHash(RecordNo, RecNoHash) = False Then
                    ConfirmationDiv.InnerHtml = TextLabels.MessageNotWaitingForValidation
                Else
                    ThisAccount = MetaGetAccount(AccountID)
                    If ThisAccount Is Nothing Then
                        SetErrorText("Could not read Account XML from Email2DB Server")
                    Else
                        ThisValidation = ThisAccount.ValidationActionFromID(ValidateActionID)
                        If ThisValidation Is Nothing Then
                            SetErrorText("No Action object for Action ID")
                            Return
                        Else
                            Session("AccountID") = AccountID
                            Session("ValidateActionID") = ValidateActionID
                            Session("RecordNo") = RecordNo
                            Session("UID") = UID
                            ' With neither survey fields nor yes/no buttons there is nothing for
                            ' the user to answer. The record is therefore validated during page
                            ' load and the stored confirmation message is shown directly.
                            If ThisValidation.SurveyFieldsXML.Length = 0 And ThisValidation.ShowYesNoButtons = False Then
                                If ValidateEdgeQueueMessage(RecordNo) Then
                                    ConfirmationDiv.InnerHtml = ValidateMessage
                                Else
                                    SetErrorText("Error validating record")
                                    Return
                                End If
                            Else
                                ' Otherwise the confirmation message is shown above the survey,
                                ' and the record stays unchanged until a button click calls
                                ' DoValidation or DoRejection.
                                ConfirmationDiv.InnerHtml = ValidateMessage
                                If ThisValidation.SurveyFieldsXML.Length > 0 Then
                                    BuildCustomFields()
                                End If
                                ShowyesNoButtons()

                            End If
                        End If
                    End If
                End If
            Else
                SetErrorText("No Message ID")
            End If
        Catch
            ' Any unexpected error during setup lands here and is shown through lblError instead
            ' of stopping the page.
            SetErrorText("InitSession:" & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the first browser language, so "fr-FR" gives "fr". A missing Accept-Language header or
    ''' an unknown culture name raises an error that falls back to "en". An empty language list
    ''' leaves Lang as it was.
    ''' </summary>
    Private Function GetLanguage() As String
        Try
            If Request.UserLanguages.GetUpperBound(0) >= 0 Then
                Dim ThisCulture As New System.Globalization.CultureInfo(Request.UserLanguages(0))
                Lang = ThisCulture.TwoLetterISOLanguageName
            End If
        Catch
            Lang = "en"
        End Try
        Return Lang
    End Function


    ''' <summary>
    ''' ASP.NET raises control change events before the button's click event in the same postback.
    ''' The handlers below have therefore already copied the entered values into SurveyFields when
    ''' DoValidation builds its XML.
    ''' </summary>
    Protected Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        DoValidation()
    End Sub

    Protected Sub btnReject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReject.Click
        DoRejection()
    End Sub

    ''' <summary>
    ''' Builds an InputFields XML string with one Field element (Name, Value, AssignTo) for every
    ''' parsed survey field, hidden and disabled ones included, and passes it to
    ''' ValidateEdgeQueueMessage. With no fields, an empty string is stored. On success the survey
    ''' and buttons are hidden and the accepted text is shown.
    ''' </summary>
    Private Sub DoValidation()
        Try
            Dim Fn As Integer
            Dim XML As New clsXML
            Dim InputFieldsXML As String = ""
            If NoSurveyFields > 0 Then
                ' An empty LineTerminator keeps the stored XML on a single line.
                XML.LineTerminator = ""
                XML.XMLSectionStart("InputFields")
                For Fn = 1 To NoSurveyFields
                    XML.XMLSectionStart("Field")
                    XML.Append(SurveyFields(Fn).Name, "Name")
                    XML.Append(SurveyFields(Fn).Value, "Value")
                    XML.Append(SurveyFields(Fn).AssignTo, "AssignTo")
                    XML.XMLSectionEnd("Field")
                Next
                XML.XMLSectionEnd("InputFields")
                InputFieldsXML = XML.GetXML
            End If
            ' This update runs on the connection that CheckHash opened earlier in the same
            ' request.
            If ValidateEdgeQueueMessage(RecordNo, InputFieldsXML) Then
                SurveyBox.Visible = False
                TableSurvey.Visible = False
                btnSubmit.Visible = False
                btnReject.Visible = False
                ConfirmationDiv.InnerHtml = TextLabels.ResponseAccepted
            End If
        Catch
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the record through RejectEdgeQueueMessage and hides the survey and buttons. The result
    ''' of the update is not checked, so the not-accepted text appears even when it fails, and
    ''' lblError then carries the error as well.
    ''' </summary>
    Private Sub DoRejection()
        Try
            RejectEdgeQueueMessage(RecordNo)
            TableSurvey.Visible = False
            btnSubmit.Visible = False
            btnReject.Visible = False
            ConfirmationDiv.InnerHtml = TextLabels.ResponseNotAccepted
        Catch
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the EdgeQueue row for RecordNo and returns True only when a row exists and the Base64
    ''' MD5 hash of its bracket-stripped UID matches the given hash. It opens MetaSQLite when
    ''' DBServerType is 99 and MetaSQLServer otherwise, and leaves that connection open for the
    ''' later update.
    ''' </summary>
    Private Function CheckHash(ByVal RecordNo As Long, ByVal Hash As String) As Boolean
        Try
            Dim SQL As String = "SELECT AccountID,UID,ValidateActionID,ValidateConfirmationMessage FROM EdgeQueue WHERE RecordNo=" & RecordNo.ToString
            Dim DT As New DataTable
            Dim DR As DataRow
            If DBServerType = 99 Then
                ' The SQLite branch connects with DBConnectionStringEdge, while the SQL Server
                ' branch uses DBConnectionString.
                MetaSQLite = New SQLiteConnection(DBConnectionStringEdge)
                MetaSQLite.Open()
                Dim Adapter As New SQLiteDataAdapter(SQL, MetaSQLite)
                Adapter.Fill(DT)
            Else
                MetaSQLServer = New SqlConnection(DBConnectionString)
                MetaSQLServer.Open()
                Dim Adapter As New SqlDataAdapter(SQL, MetaSQLServer)
                Adapter.Fill(DT)
            End If
            If DT.Rows.Count > 0 Then
                DR = CType(DT.Rows(0), DataRow)
                ' These fields are set before the hash test, so they hold the row's values even
                ' when the hash does not match.
                AccountID = CStr(DR.Item("AccountID"))
                ValidateActionID = CStr(DR.Item("ValidateActionID"))
                ValidateMessage = CStr(DR.Item("ValidateConfirmationMessage"))
                UID = CStr(DR.Item("UID"))
                UID = StripBrackets(UID)
                ' A '+' in a query string decodes to a space, so spaces are turned back into '+'
                ' before the comparison, because Base64 text can contain '+'.
                If Base64Compare(MD5Hash(UID, "Base64"), Replace(Hash, " ", "+")) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            SetErrorText(Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Processed to 0 and stores the input fields XML for RecordNo; the XML goes in as a
    ''' parameter and is empty by default. It then closes the connection. It needs the connection
    ''' that CheckHash opened in this request; without it the command fails, the error text is shown
    ''' and False is returned.
    ''' </summary>
    Private Function ValidateEdgeQueueMessage(ByVal RecordNo As Long, Optional ByVal InputFieldsXML As String = "") As Boolean
        Try
            Dim SQL As String = "UPDATE EdgeQueue SET Processed=0,ValidateInputFieldsXML=@xml WHERE RecordNo=" & RecordNo.ToString
            If DBServerType = 99 Then
                Dim Comm As New SQLiteCommand(SQL, MetaSQLite)
                Comm.Parameters.AddWithValue("@xml", InputFieldsXML)
                Comm.ExecuteNonQuery()
                MetaSQLite.Close()
            Else
                Dim Comm As New SqlCommand(SQL, MetaSQLServer)
                Comm.Parameters.AddWithValue("@xml", InputFieldsXML)
                Comm.ExecuteNonQuery()
                MetaSQLServer.Close()
            End If
            Return True
        Catch
            SetErrorText(Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Processed to 200 and a fixed ValidateExpires value on RecordNo, using the connection
    ''' CheckHash opened, then closes it. Errors are shown and give a False result.
    ''' </summary>
    Private Function RejectEdgeQueueMessage(ByVal RecordNo As Long) As Boolean
        Try
            Dim SQL As String = "UPDATE EdgeQueue SET Processed=200,ValidateExpires='2001-01-01 01:00:00' WHERE RecordNo=" & RecordNo.ToString
            If DBServerType = 99 Then
                Dim Comm As New SQLiteCommand(SQL, MetaSQLite)
                Comm.ExecuteNonQuery()
                MetaSQLite.Close()
            Else
                Dim Comm As New SqlCommand(SQL, MetaSQLServer)
                Comm.ExecuteNonQuery()
                MetaSQLServer.Close()
            End If
            Return True
        Catch
            SetErrorText(Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On Error Resume Next lets a missing ThisValidation or control pass without stopping the
    ''' page.
    ''' </summary>
    Private Sub ShowyesNoButtons()
        On Error Resume Next
        ' The buttons are shown here only when the action asks for them. BuildCustomFields may
        ' still have made btnSubmit visible on its own.
        If ThisValidation.ShowYesNoButtons = False Then Return
        btnSubmit.Visible = True
        btnReject.Visible = True
        btnSubmit.Text = TextLabels.ButtonAccept
        btnReject.Text = TextLabels.ButtonNotAccept
    End Sub

    ''' <summary>
    ''' Splits SurveyFieldsXML into Field fragments and parses each with ExtractSurveyFieldXML. It
    ''' adds one table row per enabled, non-hidden field, with an input control chosen by its list
    ''' and type, plus validators. Controls get the ID "fieldN" so the change handlers can map them
    ''' back to SurveyFields(N). Because InitSession calls this on every request, the controls are
    ''' rebuilt on postbacks before their posted values and change events are processed.
    ''' </summary>
    Private Sub BuildCustomFields()
        Try
            ' This local clsXML hides the page's XML field. ExtractTag reads the field, not this
            ' object.
            Dim XML As New clsXML
            XML.XML = ThisValidation.SurveyFieldsXML
            Dim FieldXML As String = ""
            ' The loop stops when Extract yields an empty fragment. Each fragment found adds one
            ' entry to SurveyFields.
            XML.Extract(FieldXML, "Field", False, False)
            While FieldXML.Length > 0
                NoSurveyFields += 1
                ' Growing the array by one keeps index N for the Nth fragment, with slot 0 unused.
                ReDim Preserve SurveyFields(NoSurveyFields)
                SurveyFields(NoSurveyFields).XML = FieldXML
                XML.Extract(FieldXML, "Field", False, False)
            End While

            'Does client script for only allowing numbers
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "EnsureNumeric", "<script type='text/javascript'>" & vbCrLf & _
                      "function EnsureNumeric(){" & vbCrLf & _
                      "  var key = window.event.keyCode;" & vbCrLf & _
                      "  if (key <48 || key >57)" & vbCrLf & _
                      "  window.event.returnValue = false;}" & vbCrLf & _
                      "</script>" & vbCrLf)

            ' The submit button is shown whenever the survey is built, even when ShowYesNoButtons
            ' is off. In that case it lacks the accept label that ShowyesNoButtons sets.
            btnSubmit.Visible = True
            Dim FieldNo As Integer
            For FieldNo = 1 To NoSurveyFields
                ExtractSurveyFieldXML(FieldNo)
                With SurveyFields(FieldNo)
                    If .Enabled Then
                        Dim row As New TableRow
                        Dim cell As New TableCell
                        ' A query value named "x-" plus the lower-case field name overrides the
                        ' default, so field "Phone" takes its default from "x-phone".
                        Dim ValueFromQueryString As String = GetQS("x-" & SurveyFields(FieldNo).Name.ToLower)
                        If ValueFromQueryString.Length > 0 Then SurveyFields(FieldNo).DefaultValue = ValueFromQueryString
                        ' A field whose prompt is "hidden" gets no control and no row. Its value
                        ' is the default, which may come from the query string.
                        If SurveyFields(FieldNo).Prompt.ToLower = "hidden" Then
                            SurveyFields(FieldNo).Value = SurveyFields(FieldNo).DefaultValue
                        Else
                            ' Boolean fields skip the label because the check box shows the prompt
                            ' as its own text.
                            If SurveyFields(FieldNo).FieldType.ToLower <> "boolean" Then
                                Dim FieldLabel As New Label
                                FieldLabel.Text = "<label class='label'>" & SurveyFields(FieldNo).Prompt & "</label><br />"
                                If SurveyFields(FieldNo).ValidateRequired Then FieldLabel.Font.Bold = True
                                FieldLabel.ID = "fieldlabel" & FieldNo.ToString
                                cell.Controls.Add(FieldLabel)
                            End If
                            ' A list is used only when validation is on and the list holds at
                            ' least one '|'. A leading '~' picks a drop-down and is cut off, so
                            ' "~Red|Green" gives a drop-down with Red and Green, while "Red|Green"
                            ' gives radio buttons.
                            If SurveyFields(FieldNo).Validate And SurveyFields(FieldNo).ValidateList.Length > 0 And InStr(SurveyFields(FieldNo).ValidateList, "|", CompareMethod.Binary) > 0 Then
                                If SurveyFields(FieldNo).ValidateList.StartsWith("~") Then
                                    AddDropDownList(SurveyFields(FieldNo).ValidateList.Substring(1), cell, FieldNo, SurveyFields(FieldNo).DefaultValue)
                                Else
                                    AddOptionList(SurveyFields(FieldNo).ValidateList, cell, FieldNo, SurveyFields(FieldNo).DefaultValue)
                                End If
                            Else
                                ' FieldType is compared in lower case here, while
                                ' ExtractSurveyFieldXML and the change handlers compare "Text" and
                                ' "Date" with exact case.
                                Select Case SurveyFields(FieldNo).FieldType.ToLower
                                    Case "text"
                                        Dim input As New TextBox
                                        input.MaxLength = SurveyFields(FieldNo).MaxLength
                                        ' A length of 0 or above 20 makes the box full width;
                                        ' shorter limits keep the default width.
                                        If SurveyFields(FieldNo).MaxLength = 0 Or SurveyFields(FieldNo).MaxLength > 20 Then
                                            input.Width = Unit.Percentage(100)
                                        End If
                                        If SurveyFields(FieldNo).Password Then input.TextMode = TextBoxMode.Password
                                        If SurveyFields(FieldNo).MultiLine Then
                                            input.TextMode = TextBoxMode.MultiLine
                                            If SurveyFields(FieldNo).MaxLines > 0 Then
                                                input.Rows = SurveyFields(FieldNo).MaxLines
                                            End If
                                        End If
                                        ' Defaults containing '%' are not put into the box. On
                                        ' postback the posted text is kept instead of the default.
                                        If Page.IsPostBack = False And InStr(1, SurveyFields(FieldNo).DefaultValue, "%") = 0 Then
                                            input.Text = SurveyFields(FieldNo).DefaultValue
                                        End If
                                        input.ID = "field" & FieldNo.ToString
                                        ' This handler copies the text into SurveyFields on a
                                        ' postback in which the text changed.
                                        AddHandler input.TextChanged, AddressOf InputTextChanged
                                        cell.Controls.Add(input)
                                        If SurveyFields(FieldNo).ValidateRequired Then
                                            Dim RFV As New RequiredFieldValidator
                                            RFV.ControlToValidate = input.ID
                                            RFV.Display = ValidatorDisplay.Dynamic
                                            RFV.Text = "&nbsp;*"
                                            RFV.Font.Bold = True
                                            RFV.CssClass = "errorlabels"
                                            cell.Controls.Add(RFV)
                                        End If
                                        ' Validate type 3 adds an email pattern check.
                                        ' ExtractSurveyFieldXML also forces this type on the
                                        ' built-in "Email Address" field.
                                        If SurveyFields(FieldNo).Validate And SurveyFields(FieldNo).ValidateType = 3 Then
                                            Dim validator As New RegularExpressionValidator
                                            validator.ControlToValidate = input.ID
                                            validator.Display = ValidatorDisplay.Dynamic
                                            validator.Text = TextLabels.InputInvalidEmail
                                            validator.CssClass = "errorlabels"
                                            validator.ValidationExpression = "\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"
                                            validator.SetFocusOnError = True
                                            cell.Controls.Add(validator)
                                        End If
                                        If SurveyFields(FieldNo).Mask.Length > 0 Then
                                            ' The mask is a regular expression, optionally
                                            ' followed by "{m}" and the message to show.
                                            ' "^\d{5}${m}Five digits" checks for five digits and
                                            ' shows "Five digits". A mask without "{m}" uses the
                                            ' generic invalid-input text.
                                            Dim s() As String = Split(SurveyFields(FieldNo).Mask, "{m}")
                                            Dim validator As New RegularExpressionValidator
                                            validator.ControlToValidate = input.ID
                                            validator.Display = ValidatorDisplay.Dynamic
                                            If s.Length > 1 Then
                                                validator.Text = s(1)
                                            Else
                                                validator.Text = TextLabels.InputInvalid
                                            End If
                                            validator.CssClass = "errorlabels"
                                            validator.ValidationExpression = s(0)
                                            validator.SetFocusOnError = True
                                            cell.Controls.Add(validator)
                                        End If
                                    Case "number"
                                        Dim input As New TextBox
                                        ' The EnsureNumeric script registered above rejects key
                                        ' codes outside 48 to 57, which are the digits 0 to 9.
                                        ' Input is limited to 15 characters.
                                        input.MaxLength = 15
                                        input.Attributes.Item("OnKeyPress") = "EnsureNumeric()"
                                        input.ID = "field" & FieldNo.ToString
                                        If Page.IsPostBack = False Then
                                            ' A non-numeric default is left out, so the box starts
                                            ' empty.
                                            If IsNumeric(SurveyFields(FieldNo).DefaultValue) Then input.Text = SurveyFields(FieldNo).DefaultValue
                                        End If
                                        AddHandler input.TextChanged, AddressOf InputTextChanged
                                        cell.Controls.Add(input)
                                        If SurveyFields(FieldNo).ValidateRequired Then
                                            Dim RFV As New RequiredFieldValidator
                                            RFV.ControlToValidate = input.ID
                                            RFV.Display = ValidatorDisplay.Dynamic
                                            RFV.Text = TextLabels.InputInvalid
                                            RFV.CssClass = "errorlabels"
                                            RFV.SetFocusOnError = True
                                            cell.Controls.Add(RFV)
                                        End If
                                        ' A range is checked only for validate type 1 with a
                                        ' non-zero high bound, so a high of 0 disables the check
                                        ' even if low is set. With low 1 and high 10, "{minvalue}"
                                        ' in the message becomes "1" and "{maxvalue}" becomes
                                        ' "10".
                                        If SurveyFields(FieldNo).Validate And SurveyFields(FieldNo).ValidateType = 1 And SurveyFields(FieldNo).ValidateHigh <> 0 Then
                                            Dim RV As New RangeValidator
                                            RV.MaximumValue = SurveyFields(FieldNo).ValidateHigh
                                            RV.MinimumValue = SurveyFields(FieldNo).ValidateLow
                                            RV.ControlToValidate = input.ID
                                            RV.Type = ValidationDataType.Integer
                                            RV.Display = ValidatorDisplay.Dynamic
                                            RV.Text = TextLabels.InputInvalidRange
                                            RV.Text = RV.Text.Replace("{minvalue}", SurveyFields(FieldNo).ValidateLow.ToString)
                                            RV.Text = RV.Text.Replace("{maxvalue}", SurveyFields(FieldNo).ValidateHigh.ToString)
                                            RV.CssClass = "errorlabels"
                                            RV.SetFocusOnError = True
                                            cell.Controls.Add(RV)
                                        End If
                                    Case "date"
                                        ' Date fields have no server control, so on postback
                                        ' GetInputDate reads the value straight from the posted
                                        ' form field "fieldN".
                                        If Page.IsPostBack Then SurveyFields(FieldNo).Value = GetInputDate(FieldNo)
                                        If Page.ClientScript.IsClientScriptIncludeRegistered("dateInput") = False Then
                                            Page.ClientScript.RegisterClientScriptInclude("dateInput", "Scripts/calendarDateInput.js")
                                        End If
                                        Dim lit As New Literal
                                        ' The script call is given the name "fieldN" and the
                                        ' format YYYY-MM-DD. GetInputDate reads the posted form
                                        ' under that same name.
                                        lit.Text = "<script>DateInput('field" & FieldNo.ToString & "', true, 'YYYY-MM-DD')</script>"
                                        cell.Controls.Add(lit)
                                    Case "boolean"
                                        Dim check As New CheckBox
                                        check.Text = SurveyFields(FieldNo).Prompt
                                        check.ID = "field" & FieldNo.ToString
                                        AddHandler check.CheckedChanged, AddressOf CheckBoxChanged
                                        cell.Controls.Add(check)
                                        ' The custom validator's ID is the check box ID plus
                                        ' "___validator". ValidateBooleanChecked strips that
                                        ' suffix to find the field number.
                                        If SurveyFields(FieldNo).Validate And SurveyFields(FieldNo).ValidateRequired Then
                                            Dim validator As New CustomValidator
                                            validator.ID = check.ID & "___validator"
                                            validator.Display = ValidatorDisplay.Dynamic
                                            validator.CssClass = "errorlabels"
                                            validator.SetFocusOnError = True
                                            validator.Text = "*"
                                            AddHandler validator.ServerValidate, AddressOf ValidateBooleanChecked
                                            cell.Controls.Add(validator)
                                        End If
                                End Select
                            End If
                            cell.CssClass = "surveyfieldline"
                            row.Cells.Add(cell)
                            TableSurvey.Rows.Add(row)
                        End If
                    End If
                End With
            Next
            ' rowCustom is shown whenever at least one Field fragment was found, even if every
            ' field is disabled or hidden.
            If NoSurveyFields > 0 Then
                TableSurvey.Visible = True
                rowCustom.Visible = True
            Else
                rowCustom.Visible = False
            End If
        Catch
            ' On any error the survey table is hidden and the message shown.
            TableSurvey.Visible = False
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Copies one field's fragment into the page's XML field and fills its tpField from the tags
    ''' that ExtractTag reads. Flags such as enabled, builtin, password, multiline and validate
    ''' count as set only when the tag is exactly "Y".
    ''' </summary>
    Private Sub ExtractSurveyFieldXML(ByVal FieldNo As Integer)
        Dim Fn As Integer = FieldNo
        XML = SurveyFields(Fn).XML
        'Name
        SurveyFields(Fn).Name = ExtractTag("name")
        'Enabled
        If ExtractTag("enabled") = "Y" Then SurveyFields(Fn).Enabled = True
        'Prompt
        SurveyFields(Fn).Prompt = ExtractTag("prompt")
        SurveyFields(Fn).Prompt = Replace(SurveyFields(Fn).Prompt, "%CRLF%", "<br />")
        'BuiltIn
        If ExtractTag("builtin") = "Y" Then
            SurveyFields(Fn).BuiltIn = True
            SurveyFields(Fn).BuiltInField = ExtractTag("builtinfield")
            SurveyFields(Fn).FieldType = "Text"
            SurveyFields(Fn).MaxLength = 250
            SurveyFields(Fn).Password = False
            SurveyFields(Fn).MultiLine = False
        Else
            SurveyFields(Fn).BuiltIn = False
            SurveyFields(Fn).BuiltInField = ""
            SurveyFields(Fn).FieldType = ExtractTag("type")
            ' Length, password, multiline and line count are read only for type "Text" in exact
            ' case. Other types keep zero and False.
            If SurveyFields(Fn).FieldType = "Text" Then
                SurveyFields(Fn).MaxLength = Val(ExtractTag("len"))
                SurveyFields(Fn).Password = IIf(ExtractTag("password") = "Y", True, False)
                SurveyFields(Fn).MultiLine = IIf(ExtractTag("multiline") = "Y", True, False)
                SurveyFields(Fn).MaxLines = Val(ExtractTag("lines"))
            End If
        End If
        'Mask
        SurveyFields(Fn).Mask = ExtractTag("mask")
        'Default
        SurveyFields(Fn).DefaultValue = ExtractTag("default")
        'ChangeCase
        SurveyFields(Fn).ChangeCase = Val(ExtractTag("case"))
        If ExtractTag("validate") = "Y" Then
            SurveyFields(Fn).Validate = True
            SurveyFields(Fn).ValidateType = Val(ExtractTag("validatetype"))
            ' Validate type 0 marks the field as required. Other types leave ValidateRequired at
            ' False, the structure default.
            If SurveyFields(Fn).ValidateType = 0 Then SurveyFields(Fn).ValidateRequired = True
            SurveyFields(Fn).ValidateLow = Val(ExtractTag("low"))
            SurveyFields(Fn).ValidateHigh = Val(ExtractTag("high"))
            SurveyFields(Fn).ValidateList = ExtractTag("list")
        Else
            SurveyFields(Fn).ValidateList = ""
            SurveyFields(Fn).ValidateLow = 0
            SurveyFields(Fn).ValidateHigh = 0
            SurveyFields(Fn).ValidateType = 0
            SurveyFields(Fn).ValidateRequired = False
        End If
        If SurveyFields(Fn).BuiltInField = "Email Address" Then
            SurveyFields(Fn).Validate = True
            SurveyFields(Fn).ValidateType = 3
        End If
        If InStr(1, SurveyFields(Fn).DefaultValue, "%") = 0 Then
            SurveyFields(Fn).Value = SurveyFields(Fn).DefaultValue
        End If
        SurveyFields(Fn).Value = SurveyFields(Fn).DefaultValue
        ' An empty Date field starts as today's date, written as day number, month name and year.
        If SurveyFields(Fn).FieldType = "Date" And SurveyFields(Fn).Value.Length = 0 Then SurveyFields(Fn).Value = Now.Day.ToString & " " & MonthName(Now.Date.Month) & " " & Now.Year.ToString
        SurveyFields(Fn).AssignTo = ExtractTag("assignto")
    End Sub

    ''' <summary>
    ''' Returns the text between the first "&lt;TagName&gt;" and the next "&lt;/TagName&gt;" in the
    ''' page's XML field, matching tag names without regard to case. For
    ''' "&lt;name&gt;Age&lt;/name&gt;" the start is 1, the tag length with brackets is 6 and the end
    ''' tag is at 10, so Mid takes 3 characters from position 7, giving "Age". A missing tag, a
    ''' missing end tag or any error gives an empty string.
    ''' </summary>
    Private Function ExtractTag(ByVal TagName As String) As String
        On Error GoTo L0
        Dim StartPos As Long
        Dim EndPos As Long
        StartPos = InStr(XML, "<" & TagName & ">", CompareMethod.Text)
        If StartPos > 0 Then
            EndPos = InStr(StartPos + 1, XML, "</" & TagName & ">", CompareMethod.Text)
            If EndPos > StartPos Then
                Dim NameLen As Long = Len(TagName) + 2
                ExtractTag = Mid(XML, StartPos + NameLen, EndPos - (StartPos + NameLen))
                Exit Function
            Else
                Return ""
            End If
        Else
            Return ""
        End If
L0:
        Return ""
    End Function

    ''' <summary>
    ''' Adds a radio button list with one item per non-empty piece of the '|'-separated list. A
    ''' default starting with "blank", in any case, leaves nothing preselected, and "blankrequired"
    ''' also adds a required validator. Any other default is selected on the first load only.
    ''' </summary>
    Private Sub AddOptionList(ByVal List As String, ByRef Cell As TableCell, ByVal Fn As Integer, ByVal DefaultValue As String)
        Dim Pos As Integer
        Dim RL As New RadioButtonList
        ' Errors from here on, such as from setting a default that is not among the items, are
        ' passed over so the list is still added.
        On Error Resume Next
        RL.ID = "field" & Fn.ToString
        Dim OLists() As String = Split(List, "|", , CompareMethod.Binary)
        For Pos = 0 To UBound(OLists)
            If OLists(Pos).Length > 0 Then RL.Items.Add(OLists(Pos))
        Next
        AddHandler RL.SelectedIndexChanged, AddressOf OptionChanged
        Cell.Controls.Add(RL)
        If Page.IsPostBack = False And DefaultValue.ToLower.StartsWith("blank") = False Then
            RL.SelectedValue = DefaultValue
        End If
        If DefaultValue.ToLower = "blankrequired" Then
            Dim RFV As New RequiredFieldValidator
            RFV.ControlToValidate = RL.ID
            RFV.Display = ValidatorDisplay.Dynamic
            RFV.Text = TextLabels.InputInvalidOption
            RFV.CssClass = "errorlabels"
            RFV.ForeColor = Nothing
            Cell.Controls.Add(RFV)
        End If
    End Sub

    ''' <summary>
    ''' Builds a drop-down from the non-empty '|'-separated pieces and selects the default on the
    ''' first load, with On Error Resume Next passing over any error from that. Unlike the radio
    ''' list, it has no "blank" handling and no required validator.
    ''' </summary>
    Private Sub AddDropDownList(ByVal list As String, ByVal cell As TableCell, ByVal fn As Integer, ByVal DefaultValue As String)
        Dim i As Integer
        Dim v() As String = Split(list, "|", , CompareMethod.Binary)
        Dim d As New DropDownList
        On Error Resume Next
        For i = 0 To UBound(v)
            If v(i).Length > 0 Then d.Items.Add(v(i))
        Next
        AddHandler d.SelectedIndexChanged, AddressOf DropDownSelected
        d.ID = "field" & fn.ToString
        cell.Controls.Add(d)
        If Page.IsPostBack = False Then
            d.SelectedValue = DefaultValue
        End If
    End Sub

    ''' <summary>
    ''' Finds the field from the control ID: Mid from position 6 skips "field", so "field12" gives
    ''' 12. Trimmed empty input falls back to the default. For Text fields, ChangeCase 1 upper-cases
    ''' the value and 2 turns it into proper case, so "blue car" becomes "Blue Car".
    ''' </summary>
    Protected Sub InputTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim ID As String = sender.id
            Dim Number As Integer = Val(Mid(ID, 6))
            SurveyFields(Number).Value = sender.text.ToString.Trim
            If SurveyFields(Number).Value = "" And SurveyFields(Number).DefaultValue.Length > 0 Then SurveyFields(Number).Value = SurveyFields(Number).DefaultValue
            If SurveyFields(Number).FieldType = "Text" Then
                Select Case SurveyFields(Number).ChangeCase
                    Case 1
                        SurveyFields(Number).Value = SurveyFields(Number).Value.ToUpper
                    Case 2
                        SurveyFields(Number).Value = StrConv(SurveyFields(Number).Value, VbStrConv.ProperCase)
                End Select
            End If
        Catch
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the check state as "True" or "False", which ValidateBooleanChecked converts back with
    ''' CBool. The default fallback never applies because that text is never empty.
    ''' </summary>
    Protected Sub CheckBoxChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim ID As String = sender.id
            Dim Number As Integer = Val(Mid(ID, 6))
            SurveyFields(Number).Value = sender.checked.ToString
            If SurveyFields(Number).Value = "" And SurveyFields(Number).DefaultValue.Length > 0 Then SurveyFields(Number).Value = SurveyFields(Number).DefaultValue
        Catch
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the ID at its first underscore before reading the number after "field". It then stores
    ''' the selected value, or an empty string when nothing is selected.
    ''' </summary>
    Protected Sub OptionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim list As Web.UI.WebControls.RadioButtonList = TryCast(sender, Web.UI.WebControls.RadioButtonList)
            If list IsNot Nothing Then
                Dim ID As String = list.ID
                Dim Pos As Integer = InStr(ID, "_", CompareMethod.Binary)
                If Pos > 0 Then
                    ID = Mid(ID, 1, Pos - 1)
                End If
                Dim fn As Integer = Val(Mid(ID, 6))
                If list.SelectedIndex >= 0 Then
                    SurveyFields(fn).Value = list.SelectedValue
                Else
                    SurveyFields(fn).Value = ""
                End If
            End If
        Catch
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same field mapping, default fallback and case rules as InputTextChanged to the
    ''' drop-down's selected value.
    ''' </summary>
    Protected Sub DropDownSelected(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim ID As String = sender.id
            Dim Number As Integer = Val(Mid(ID, 6))
            SurveyFields(Number).Value = sender.text.ToString.Trim
            If SurveyFields(Number).Value = "" And SurveyFields(Number).DefaultValue.Length > 0 Then SurveyFields(Number).Value = SurveyFields(Number).DefaultValue
            If SurveyFields(Number).FieldType = "Text" Then
                Select Case SurveyFields(Number).ChangeCase
                    Case 1
                        SurveyFields(Number).Value = SurveyFields(Number).Value.ToUpper
                    Case 2
                        SurveyFields(Number).Value = StrConv(SurveyFields(Number).Value, VbStrConv.ProperCase)
                End Select
            End If
        Catch
            SetErrorText(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the posted "fieldN" form value, parses it with DateValue and rebuilds it as day
    ''' number, month name and year, the same layout as the default date. A missing, empty or
    ''' unparseable value gives an empty string.
    ''' </summary>
    Private Function GetInputDate(ByVal FieldNo As Integer) As String
        Try
            GetInputDate = ""
            Dim DateText As String = Page.Request("field" & FieldNo.ToString)
            If DateText Is Nothing Then Exit Function
            If DateText.Length > 0 Then
                Dim DateVal As Date = DateValue(DateText)
                GetInputDate = DateVal.Day.ToString & " " & MonthName(DateVal.Month) & " " & DateVal.Year.ToString
            End If
        Catch
            GetInputDate = ""
        End Try
    End Function

    ''' <summary>
    ''' Passes only when the field's stored value converts to True, so a required check box must be
    ''' ticked; an empty value fails.
    ''' </summary>
    Protected Sub ValidateBooleanChecked(ByVal Src As Object, ByVal args As ServerValidateEventArgs)
        Dim Validator As CustomValidator = TryCast(Src, CustomValidator)
        Dim CheckID As String = Validator.ID.Replace("___validator", "")
        Dim Fnumber As Integer = Val(Mid(CheckID, 6))
        If SurveyFields(Fnumber).Value = "" Then
            args.IsValid = False
        Else
            args.IsValid = CBool(SurveyFields(Fnumber).Value)
        End If
    End Sub

    ''' <summary>
    ''' Returns the query value for Key, or an empty string. With no query string at all the lookup
    ''' is skipped. A missing key makes QueryString return Nothing, and On Error Resume Next passes
    ''' over the ToString error that follows, leaving the result empty.
    ''' </summary>
    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        GetQS = ""
        If Request.QueryString.Keys.Count > 0 Then
            GetQS = Request.QueryString(Key).ToString
            If GetQS Is Nothing Then GetQS = ""
        End If
    End Function

    ''' <summary>
    ''' Appends to lblError with a space between messages, so several errors in one request all
    ''' appear together.
    ''' </summary>
    Private Sub SetErrorText(ByVal Text As String)
        On Error Resume Next
        lblError.Visible = True
        If lblError.Text.Length > 0 Then lblError.Text &= " "
        lblError.Text &= Text
    End Sub

    ''' <summary>
    ''' Disposes whichever connection CheckHash opened, including one left open when no update ran.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        If MetaSQLite IsNot Nothing Then MetaSQLite.Dispose()
        If MetaSQLServer IsNot Nothing Then MetaSQLServer.Dispose()
    End Sub

    ''' <summary>
    ''' Mobile browsers are redirected to validatemobile.aspx with the same id, URL-encoded. All
    ''' others build the page here in PreInit, before view state and posted values are loaded, so
    ''' the dynamic survey controls exist when ASP.NET restores them and raises their change events.
    ''' </summary>
    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        If IsMobile(Request) Then
            Response.Redirect("validatemobile.aspx?id=" & Web.HttpUtility.UrlEncode(GetQS("id")))
        Else
            InitSession()
        End If
    End Sub
End Class
