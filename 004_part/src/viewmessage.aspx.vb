Imports Chilkat
Imports System.DateTime

Partial Public Class viewmessage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Per-request message object: InitSession creates it from the query string, ShowEmail fills
    ''' its bodies and related items, IsRelated reads its related items, and it is stored in
    ''' Session("Message") twice.
    ''' </summary>
    Dim Message As clsMessage

    ''' <summary>
    ''' Work happens only on the first GET, and only when both InitSettings(False) and InitSession
    ''' return True. Any exception raised along the way is caught, and its description is shown in
    ''' the error row.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If Not Page.IsPostBack Then
                If InitSettings(False) Then
                    If InitSession() Then
                        ' Expires 0, an absolute expiry one day in the past, and no-cache/private
                        ' headers together keep browsers and proxies from reusing a stale copy of
                        ' the message view.
                        Response.Expires = 0
                        Response.ExpiresAbsolute = Now.AddDays(-1)
                        Response.CacheControl = "no-cache"
                        Response.AddHeader("Pragma", "no-cache")
                        Response.AddHeader("cache-control", "private")
                        ' Stored before ShowEmail runs. ShowEmail stores it again once the bodies
                        ' and related items are filled in.
                        Session("Message") = Message
                        ShowEmail()
                    End If
                Else
                    rwErr.Visible = True
                    lblError.Text = "Invalid message id"
                End If
            Else
                rwErr.Visible = True
                lblError.Text = LastError
            End If
        Catch
            lblError.Text = Err.Description
            rwErr.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' Accepts two query forms. In the first, "id" holds the organisation id in its first 10
    ''' characters with the Guid right after it, as in viewmessageattachment links built below. In
    ''' the second, separate "orgid" and "recordno" values are given. Returns False when neither
    ''' form is usable or when parsing throws.
    ''' </summary>
    Private Function InitSession() As Boolean
        Try
            Dim ID As String = GetQS("id")

            Message = New clsMessage
            If ID.Length > 0 Then
                ' Mid is 1-based, so characters 1 to 10 become OrgID and everything from character
                ' 11 on becomes Guid. An id shorter than 11 characters leaves Guid empty but still
                ' returns True.
                Message.OrgID = Mid(ID, 1, 10)
                Message.Guid = Mid(ID, 11)
                Return True
            Else
                Message.OrgID = GetQS("orgid")
                ' The query value is converted to RecordNo. A non-numeric value raises an error,
                ' which the Catch turns into False.
                Message.RecordNo = GetQS("recordno")
                ' Both conditions are evaluated, because And does not short-circuit. The record
                ' number must be positive.
                If Message.OrgID.Length > 0 And Message.RecordNo > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses the stored MIME once and fills the page in order: dates, processing info, the raw
    ''' header table, the message log, the address rows, the bodies with inline images rewritten,
    ''' the importance icon, the attachment list, and the top pane height. Any error stops the rest
    ''' and ends up in lblError.
    ''' </summary>
    Private Sub ShowEmail()
        ' The Catch captures the error text, and it is shown after the Try. On failure, the
        ' controls filled before the error stay as they are.
        Dim strErr As String = ""
        ' Counts optional rows made visible (processed date, processed by, CC, BCC, each listed
        ' attachment) so the top pane height can grow with them.
        Dim Count As Integer = 0

        Try
            Dim M As Chilkat.Email = New Chilkat.Email
            Dim MsgDate As DateTime
            Dim Trigger As String = ""
            Dim Account As String = ""
            Dim OtherAccount As String = ""
            Dim FromAddress As String = ""
            Dim CcAddresses As String = ""
            Dim BccAddresses As String = ""
            Dim Blind As String = ""
            Dim h As Integer
            Dim sValue As String
            Dim i As Integer
            Dim strUID As String
            Dim CustomerID As String = ""
            Dim Org As clsUserOrganization
            Dim MsgProcessedDate As DateTime
            Dim Importance As Integer
            Dim TopHeaderName As String
            Dim dtMsgs As DataTable
            Dim Log As String

            Importance = 0

            ' Loads the MIME text for whichever identity InitSession filled: Guid with OrgID, or
            ' RecordNo with OrgID.
            m.SetFromMimeText(GetMessageMime(Message.Guid, Message.OrgID, Message.RecordNo))

            Org = MetaGetOrganization(Message.OrgID)

            ' A message opened by record number hides the powered-by link.
            If Message.RecordNo > 0 Then
                linkPoweredBy.Visible = False
            End If

            ' Chilkat's LocalDate gives the Date header converted to local time. It is shown as
            ' short date plus short time.
            MsgDate = m.LocalDate
            lblSubject.Text = Server.HtmlEncode(m.Subject)
            lblMessageDate.Text = Format(MsgDate, "Short Date") & " " & Format(MsgDate, "Short Time")
            rwDate.Visible = True

            sValue = m.GetHeaderField("Email2DB-ProcessedDate")
            If Not String.IsNullOrEmpty(sValue) Then
                ' Convert.ToDateTime parses with the current culture. An unparsable header throws,
                ' and the outer Catch then shows the error and skips the rest of the page.
                MsgProcessedDate = Convert.ToDateTime(sValue)
                If Hosted Then
                    If Not (Org Is Nothing) Then
                        ' On hosted installs, the stored processed date is shifted by the
                        ' organisation's offset in minutes. For example, an offset of -300 moves
                        ' 15:00 back to 10:00. Without an organisation, no shift is applied.
                        MsgProcessedDate = DateAdd("n", Org.UTCOffsetMins, MsgProcessedDate)
                    End If
                End If
                rwProcessedDate.Visible = True
                lblProcessedDate.Text = Format(MsgProcessedDate, "Short Date") & " " & Format(MsgProcessedDate, "Short Time")
                Count += 1
            End If

            Account = m.GetHeaderField("Email2DB-AccountID")
            Trigger = m.GetHeaderField("Email2DB-TriggerID")

            If Not String.IsNullOrEmpty(Account) Then
                ' The processed-by row appears only when the account id resolves to an account. An
                ' unknown id leaves the row hidden and adds nothing to Count.
                Dim objAccount As clsAccount = MetaGetAccount(Account)
                If Not (objAccount Is Nothing) Then
                    Count += 1
                    rwProcessedBy.Visible = True
                    lblProcessedBy.Text = objAccount.Name

                    If Not String.IsNullOrEmpty(Trigger) Then
                        If Not (objAccount.TriggerFromID(Trigger) Is Nothing) Then
                            ' The label grows step by step, for example "Inbox - Invoices
                            ' (Matched) (Success)". The trigger suffixes are added only when the
                            ' trigger id resolves on that account.
                            lblProcessedBy.Text += " - " & objAccount.TriggerFromID(Trigger).Name

                            sValue = m.GetHeaderField("Email2DB-TriggerMatch")
                            If Not String.IsNullOrEmpty(sValue) Then
                                If sValue = "Y" Then
                                    lblProcessedBy.Text = lblProcessedBy.Text & " (Matched)"
                                Else
                                    lblProcessedBy.Text = lblProcessedBy.Text & " (Did Not Match Trigger Conditions)"
                                End If
                            End If

                            sValue = m.GetHeaderField("Email2DB-TriggerSuccess")
                            If Not String.IsNullOrEmpty(sValue) Then
                                If sValue = "Y" Then
                                    lblProcessedBy.Text = lblProcessedBy.Text & " (Success)"
                                Else
                                    lblProcessedBy.Text = lblProcessedBy.Text & " (One Or More Actions Failed)"
                                    ' Only a failed trigger puts the trigger error header into
                                    ' lblStatus, HTML-encoded.
                                    lblStatus.Text = Server.HtmlEncode(m.GetHeaderField("Email2DB-TriggerError"))
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            ' Every header field, in MIME order, becomes one name/value row. Both cells are
            ' HTML-encoded, so header content is shown as text.
            For h = 0 To m.NumHeaderFields - 1
                Dim r As New TableRow
                Dim Cell1 As TableCell = New TableCell
                Dim Cell2 As TableCell = New TableCell
                Cell1.CssClass = "headername"
                Cell2.CssClass = "headervalue"
                Cell1.Text = Server.HtmlEncode(m.GetHeaderFieldName(h)) & ":"
                Cell2.Text = Server.HtmlEncode(m.GetHeaderFieldValue(h))
                r.Cells.Add(Cell1)
                r.Cells.Add(Cell2)
                TableHeaders.Rows.Add(r)
            Next

            strUID = m.GetHeaderField("Email2DB-UID")

            If Not String.IsNullOrEmpty(strUID) Then
                ' The log table is filled only when the Email2DB-UID header exists. Its rows are
                ' the MessageLog lines for this record number, ordered by RecordNo.
                dtMsgs = GetMessageStoreDataTable("SELECT * FROM MessageLog WHERE RecordNoMessage = " & Message.RecordNo.ToString & " ORDER BY RecordNo")

                If Not (dtMsgs Is Nothing) Then
                    For Each dr As DataRow In dtMsgs.Rows
                        Dim r As New TableRow
                        Dim Cell1 As TableCell = New TableCell
                        Dim Cell2 As TableCell = New TableCell
                        Cell1.CssClass = "headername"
                        Cell2.CssClass = "headervalue"
                        ' DateStamp is converted to DateTime implicitly. A DBNull value would
                        ' throw into the outer Catch.
                        Dim LogDate As DateTime = dr("DateStamp")
                        Cell1.Text = Format(LogDate, "Short Date") & " " & Format(LogDate, "Short Time")
                        Cell2.Text = Server.HtmlEncode(dr("Line").ToString)

                        r.Cells.Add(Cell1)
                        r.Cells.Add(Cell2)
                        TableLog.Rows.Add(r)
                    Next
                End If
            End If

            lnkFrom.Text = m.FromName
            lnkFrom.NavigateUrl = "mailto:" & CStr(m.FromAddress)

            If CStr(m.FromName).Length > 0 Then
                ' With a display name, the link text reads "Name <address>"; otherwise it is the
                ' bare address. The mailto target always uses the bare address.
                lnkFrom.Text = Server.HtmlEncode(CStr(m.FromName) & " <" & m.FromAddress & ">")
            Else
                lnkFrom.Text = Server.HtmlEncode(m.FromAddress)
            End If
            lnkFrom.Target = "_blank"

            rwFrom.Visible = IIf(lnkFrom.Text.Length > 0, True, False)

            ' Each To recipient becomes a mailto link showing the name, or the address when the
            ' name is empty. Links after the first are separated by ";&nbsp;".
            For i = 0 To m.NumTo - 1
                Dim l As New HyperLink
                l.Text = Server.HtmlEncode(CStr(m.GetToName(i)))
                If l.Text.Length = 0 Then l.Text = Server.HtmlEncode(CStr(m.GetToAddr(i)))
                l.NavigateUrl = "mailto:" & CStr(m.GetToAddr(i))
                l.Target = "_blank"
                If i > 0 Then
                    cellTo.Controls.Add(New LiteralControl(";&nbsp;"))
                End If
                cellTo.Controls.Add(l)
                ' FromAddress collects the To addresses only to decide whether rwTo is shown.
                ' "a@x;b@y;" has its trailing semicolon cut to "a@x;b@y".
                FromAddress = FromAddress & CStr(m.GetToAddr(i)) & ";"
            Next

            FromAddress = FromAddress.Trim
            If FromAddress.Length > 0 Then
                FromAddress = Mid(FromAddress, 1, FromAddress.Length - 1)
            End If
            rwTo.Visible = IIf(FromAddress.Length > 0, True, False)

            ' CC and BCC each add one to Count however many recipients they hold.
            If m.NumCC > 0 Then
                Count += 1
                For i = 0 To m.NumCC - 1
                    Dim l As New HyperLink
                    l.Text = Server.HtmlEncode(CStr(m.GetCcName(i)))
                    If l.Text.Length = 0 Then l.Text = Server.HtmlEncode(CStr(m.GetCcAddr(i)))
                    l.NavigateUrl = "mailto:" & CStr(m.GetCcAddr(i))
                    l.Target = "_blank"
                    If i > 0 Then
                        cellCC.Controls.Add(New LiteralControl(";&nbsp;"))
                    End If
                    cellCC.Controls.Add(l)
                    CcAddresses = CcAddresses & CStr(m.GetCcAddr(i)) & ";"
                Next

                CcAddresses = CcAddresses.Trim
                If CcAddresses.Length > 0 Then
                    CcAddresses = Mid(CcAddresses, 1, CcAddresses.Length - 1)
                End If
                rwCC.Visible = IIf(CcAddresses.Length > 0, True, False)
            End If

            If m.NumBcc > 0 Then
                Count += 1
                For i = 0 To m.NumBcc - 1
                    Dim l As New HyperLink
                    l.Text = Server.HtmlEncode(CStr(m.GetBccName(i)))
                    If l.Text.Length = 0 Then l.Text = Server.HtmlEncode(CStr(m.GetBccAddr(i)))
                    l.NavigateUrl = "mailto:" & CStr(m.GetBccAddr(i))
                    l.Target = "_blank"
                    If i > 0 Then
                        cellBCC.Controls.Add(New LiteralControl(";&nbsp;"))
                    End If
                    cellBCC.Controls.Add(l)
                    BccAddresses = BccAddresses & CStr(m.GetBccAddr(i)) & ";"
                Next

                BccAddresses = BccAddresses.Trim
                If BccAddresses.Length > 0 Then
                    BccAddresses = Mid(BccAddresses, 1, BccAddresses.Length - 1)
                End If
                rwBCC.Visible = IIf(BccAddresses.Length > 0, True, False)
            End If

            ' A missing plain or HTML body is stored as an empty string, never left unset.
            If m.HasPlainTextBody Then
                Message.ContentPlain = CStr(m.GetPlainTextBody)
            Else
                Message.ContentPlain = ""
            End If

            If m.HasHtmlBody Then
                Message.ContentHTML = CStr(m.GetHtmlBody)

                ' Inline parts are handled in two passes, first over attachments and then over
                ' MIME related items. Each part referenced as "cid:<id>" in the HTML is appended
                ' to Message.RelatedItems and the reference is rewritten to content.ashx.
                If m.NumRelatedItems > 0 Or m.NumAttachments > 0 Then
                    Dim j, Pos As Integer
                    Dim strContentId As String = ""
                    ' RelatedItems is used 1-based. NumRelatedItems is incremented before the
                    ' ReDim Preserve, so slot 0 is never filled and the newest item sits at index
                    ' NumRelatedItems.
                    For j = 0 To m.NumAttachments - 1
                        strContentId = m.GetAttachmentHeader(j, "Content-ID")
                        If Not String.IsNullOrEmpty(strContentId) Then

                            ' Surrounding angle brackets are stripped, so "<img1@host>" becomes
                            ' "img1@host" to match the "cid:img1@host" form used in HTML.
                            If Mid(strContentId, 1, 1) = "<" Then
                                strContentId = Mid(strContentId, 2)
                            End If

                            If Mid(strContentId, strContentId.Length, 1) = ">" Then
                                strContentId = Mid(strContentId, 1, strContentId.Length - 1)
                            End If

                            'if this related ID is not in the body, then dont create
                            If InStr(1, Message.ContentHTML, "cid:" & strContentId) = 0 Then
                                strContentId = ""
                            End If

                            If strContentId.Length > 0 Then
                                If InStr(1, m.GetAttachmentHeader(j, "Content-Disposition"), "inline;", CompareMethod.Text) > 0 Or m.GetAttachmentHeader(j, "Content-Disposition").ToLower = "inline" Or strContentId.Length > 0 Then
                                    Message.NumRelatedItems += 1
                                    ReDim Preserve Message.RelatedItems(Message.NumRelatedItems)

                                    Message.RelatedItems(Message.NumRelatedItems).Name = CStr(m.GetAttachmentFilename(j))
                                    Message.RelatedItems(Message.NumRelatedItems).Content = m.GetAttachmentData(j)
                                    Message.RelatedItems(Message.NumRelatedItems).ContentType = CStr(m.GetAttachmentContentType(j))

                                    ' Every occurrence is replaced, case-insensitively. When this
                                    ' is the first related item, "cid:img1@host" becomes
                                    ' "content.ashx?id=1".
                                    Message.ContentHTML = Replace(Message.ContentHTML, "cid:" & strContentId, "content.ashx?id=" & Message.NumRelatedItems.ToString, 1, -1, CompareMethod.Text)
                                End If
                            End If
                        End If
                    Next

                    ' Because the first pass has already rewritten matching references, a related
                    ' part whose Content-ID was already taken from an attachment no longer finds
                    ' "cid:" in the body and is skipped.
                    For j = 0 To m.NumRelatedItems - 1
                        strContentId = m.GetRelatedContentID(j)
                        If Not String.IsNullOrEmpty(strContentId) Then
                            If Mid(strContentId, 1, 1) = "<" Then
                                strContentId = Mid(strContentId, 2)
                            End If

                            If Mid(strContentId, strContentId.Length, 1) = ">" Then
                                strContentId = Mid(strContentId, 1, strContentId.Length - 1)
                            End If

                            If InStr(1, Message.ContentHTML, "cid:" & strContentId) = 0 Then
                                strContentId = ""
                            End If

                            If strContentId.Length > 0 Then
                                Message.NumRelatedItems += 1
                                ReDim Preserve Message.RelatedItems(Message.NumRelatedItems)

                                Message.RelatedItems(Message.NumRelatedItems).Name = CStr(m.GetRelatedFilename(j))
                                Message.RelatedItems(Message.NumRelatedItems).Content = m.GetRelatedData(j)
                                Message.RelatedItems(Message.NumRelatedItems).ContentType = CStr(m.GetRelatedContentType(j))

                                Message.ContentHTML = Replace(Message.ContentHTML, "cid:" & strContentId, "content.ashx?id=" & Message.NumRelatedItems.ToString, 1, -1, CompareMethod.Text)

                            End If
                        End If
                    Next
                End If
            Else
                Message.ContentHTML = ""
            End If

            ' Val reads the leading number, so "1 (Highest)" gives 1 and shows the high-importance
            ' icon, and "5 (Lowest)" gives 5 for the low one. A missing header gives 0, and no
            ' icon is shown.
            Importance = Val(m.GetHeaderField("X-Priority"))

            Select Case Importance
                Case 1
                    imgImportance.Visible = True
                Case 5
                    imgLowImportance.Visible = True
            End Select

            rwDate.Visible = True
            ' Reached only when nothing above has thrown, so the error row is hidden. The
            ' attachment row starts hidden and is shown only if an attachment is listed.
            rwErr.Visible = False
            rwAtt.Visible = False

            If m.NumAttachments > 0 Then
                Dim attName As String = ""
                Dim attHeader As String = ""
                Dim attExt As Integer = 0
                Dim attSize As Integer = 0
                Dim strExtension As String = ""
                Dim strContentTYpe As String = ""
                Dim FolderMapPath As String = ""
                Dim ImageFile As String = ""

                FolderMapPath = Server.MapPath("")

                ' An attachment is listed only if it has a filename, was not already taken as a
                ' related item by name, and its Content-Disposition does not contain "inline;".
                For i = 0 To m.NumAttachments - 1
                    attName = m.GetAttachmentFilename(i)

                    If Not String.IsNullOrEmpty(attName) Then
                        If Not IsRelated(attName) Then
                            attHeader = m.GetAttachmentHeader(i, "Content-Disposition")
                            If InStr(1, attHeader, "inline;", CompareMethod.Text) = 0 Then
                                Count += 1
                                Dim r As New TableRow
                                Dim tc As TableCell = New TableCell
                                Dim ti As TableCell
                                Dim l As New HyperLink
                                Dim img As New Image

                                attSize = m.GetAttachmentSize(i)

                                l.Text = Server.HtmlEncode(attName & " (" & Bytes(attSize) & ")")
                                l.CssClass = "attachment"
                                ' The id parameter rebuilds the OrgID-plus-Guid form that
                                ' InitSession splits. n is the zero-based attachment index, and
                                ' recordno is appended only when positive.
                                l.NavigateUrl = "viewmessageattachment.aspx?id=" & Message.OrgID & Message.Guid & "&n=" & i.ToString & IIf(Message.RecordNo > 0, "&recordno=" & Message.RecordNo, "")
                                l.Target = "_blank"

                                strContentTYpe = m.GetAttachmentContentType(i)
                                ' InStrRev finds the last dot, so "report.final.pdf" yields "pdf".
                                ' A name without a dot yields an empty extension.
                                attExt = InStrRev(attName, ".")
                                If attExt > 0 Then
                                    strExtension = Mid(attName, attExt + 1)
                                Else
                                    strExtension = ""
                                End If
                                ' Dir returns the first file in Images/FileTypes whose base name
                                ' equals the extension, with any suffix, or "" when there is none.
                                ImageFile = Dir(FolderMapPath & "/Images/FileTypes/" & strExtension & ".*")

                                If ImageFile.Length > 0 Then
                                    img.ImageUrl = "Images/FileTypes/" & ImageFile
                                Else
                                    ' Fallback icons: Document.png by default, then txt.gif if the
                                    ' content type contains "text", then jpg.gif if it contains
                                    ' "image". The image check runs last, so it wins when both
                                    ' match.
                                    img.ImageUrl = "Images/FileTypes/Document.png"

                                    If InStr(strContentTYpe, "text") > 0 Then
                                        img.ImageUrl = "Images/FileTypes/txt.gif"
                                    End If

                                    If InStr(strContentTYpe, "image") > 0 Then
                                        img.ImageUrl = "Images/FileTypes/jpg.gif"
                                    End If
                                End If

                                If img.ImageUrl.Length > 0 Then
                                    ti = New TableCell
                                    ti.Controls.Add(img)
                                    ' The icon cell is fixed at 20 pixels, so attachment names
                                    ' line up in the second column.
                                    ti.Width = Unit.Pixel(20)
                                    r.Cells.Add(ti)
                                Else
                                    ti = New TableCell
                                    ti.Width = Unit.Pixel(20)
                                    r.Cells.Add(ti)
                                End If
                                tc.Controls.Add(l)
                                r.Cells.Add(tc)
                                TableAttachments.Rows.Add(r)

                                rwAtt.Visible = True
                            End If
                        End If
                    End If
                Next
            End If

            If Count > 0 Then
                ' The height is capped at ten rows. For example, Count = 4 gives 80 + 20 * 4 =
                ' 160, and any Count above 10 gives 280.
                If Count > 10 Then Count = 10
                topPane.Style.Add("height", CStr(80 + (20 * Count)))
            End If

            Session("Message") = Message
            ' The content frame receives only the Guid in its query string.
            ContentFrame.Attributes("src") = "viewmessagecontent.aspx?&id=" & Message.Guid

        Catch
            strErr = Err.Description
        End Try
        If strErr.Length > 0 Then
            rwErr.Visible = True
            lblError.Text = strErr
        End If
    End Sub

    ''' <summary>
    ''' Looks for an exact, case-sensitive filename match among RelatedItems 1 to NumRelatedItems.
    ''' It returns False when there are none, or when the array access throws.
    ''' </summary>
    Private Function IsRelated(ByVal Filename As String) As Boolean
        Try
            IsRelated = False
            Dim i As Integer
            For i = 1 To Message.NumRelatedItems
                If Message.RelatedItems(i).Name = Filename Then
                    IsRelated = True
                    Exit For
                End If
            Next
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the named header of the given email. A Nothing result or any exception is turned
    ''' into an empty string.
    ''' </summary>
    Private Function HeaderField(ByRef EML As Chilkat.Email, ByVal HeaderFieldName As String) As String
        Try
            HeaderField = EML.GetHeaderField(HeaderFieldName)
            If HeaderField Is Nothing Then HeaderField = ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True for any row; the row is not examined.
    ''' </summary>
    Private Function HasAccess(ByRef MSG As DataRow) As Boolean
        HasAccess = True
    End Function

    ''' <summary>
    ''' Returns the query value for Key, or "" when the query string is empty. For a missing key,
    ''' the indexer gives Nothing and ToString throws; On Error Resume Next then leaves the initial
    ''' "".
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
    ''' Formats a size with decimal units. 2,500,000 gives "2.50MB", 15,400 gives "15KB", 5,000
    ''' gives "5000 B", and zero or negative gives "".
    ''' </summary>
    Private Function Bytes(ByVal TBytes As Integer) As String
        Bytes = ""
        On Error GoTo DoErr
        Dim intKB As Long
        If TBytes > 0 Then
            ' Exactly 1,000,000 is not above the limit, so it falls to the KB branch and shows
            ' "1000KB".
            If TBytes > 1000000 Then
                Bytes = Format((TBytes / 1000000), "#####.00") & "MB"
            Else
                If TBytes > 10000 Then
                    ' Assigning the Double quotient to a Long rounds it rather than truncating, so
                    ' 15,600 bytes shows as 16KB.
                    intKB = TBytes / 1000
                    Bytes = Format(intKB, "###") & "KB"
                Else
                    Bytes = TBytes & " B"
                End If
            End If
        End If
        Exit Function
' On error, the function returns whatever Bytes held at that point, at least the initial "".
DoErr:
    End Function

    ''' <summary>
    ''' Returns a fixed HTML paragraph.
    ''' </summary>
    Private Function TestText() As String
        Dim t As String
        t = "<p>To Sherlock Holmes she is always <i>the</i> woman. I have seldom heard him mention her under any other name. In his eyes she eclipses and predominates the whole of her sex. It was not that he felt any emotion akin to love for Irene Adler. All emotions, and that one particularly, were abhorrent to his cold, precise but admirably balanced mind. He was, I take it, the most perfect reasoning and observing machine that the world has seen, but as a lover he would have placed himself in a false position. He never spoke of the softer passions, save with a gibe and a sneer. They were admirable things for the observer&#8212;excellent for drawing the veil from men&#8217;s motives and actions. But for the trained reasoner to admit such intrusions into his own delicate and finely adjusted temperament was to introduce a distracting factor which might throw a doubt upon all his mental results. Grit in a sensitive instrument, or a crack in one of his own high-power lenses, would not be more disturbing than a strong emotion in a nature such as his. And yet there was but one woman to him, and that woman was the late Irene Adler, of dubious and questionable memory.</p>"
        Return t
    End Function


End Class
