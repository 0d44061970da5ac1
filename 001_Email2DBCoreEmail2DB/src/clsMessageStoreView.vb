''' <summary>
''' Presents a filtered, paged list of stored messages fetched over HTTP through Server. CreateView
''' asks countmessages.xml for the total, works out TotalPages and loads the first page. NextPage,
''' PreviousPage and the PageNumber setter then move CurrentPageNumber and call GetMessagesPage,
''' which turns the page number into a row range. Each page response is parsed by SplitMessageSet
''' into CurrentMessageView, whose columns the constructor sets up. QueryString reads the filter
''' fields on every request, so after changing a filter, CreateView must run again to refresh the
''' totals.
''' </summary>
Public Class clsMessageStoreView

    Public ForAccount As clsAccount
    Public ForTrigger As clsAccountTrigger
    Public FromDate As Date
    Public ToDate As Date = Now.Date
    Public ShowMessagesWithErrorsOnly As Boolean
    Public ShowTriggerMatchesOnly As Boolean
    Public SearchText As String
    Public ForFolder As clsUserFolder

    Public PageSize As Short = 500  'In testing 500 rows on the transfer gave optimum speed with minimum client overhead
    ''' <summary>
    ''' CurrentPageRows is the upper bound of the split response lines. It is not a count of the
    ''' rows added, since blank lines are skipped.
    ''' </summary>
    Public CurrentPageRows, TotalMessages, TotalPages As Integer
    Public CurrentMessageView As New DataTable
    Dim colRecordNo As New DataColumn("Record Number", GetType(Integer))
    Dim colImportance As New DataColumn("Importance", GetType(String))
    Dim colAttachments As New DataColumn("Attachments", GetType(Boolean))
    Dim colFolderID As New DataColumn("FolderID", GetType(String))
    Dim colFromAddress As New DataColumn("From Address", GetType(String))
    Dim colSubject As New DataColumn("Subject", GetType(String))
    Dim colMessageDate As New DataColumn("Message Date", GetType(DateTime))
    Dim colProcessDate As New DataColumn("Process Date", GetType(DateTime))
    Dim colFlags As New DataColumn("Flags", GetType(Integer))
    Dim colMatch As New DataColumn("Match", GetType(Boolean))
    Dim colSuccess As New DataColumn("Success", GetType(Boolean))
    Dim colLastError As New DataColumn("Last Error", GetType(String))

    Public Function GetMessageMime(ByVal RecordNo As Integer) As String
        ' Returns the transferred text when the GET succeeds. Otherwise the function ends without
        ' a value and returns Nothing.
        If Server.HTTPGet("getmessage.xml?recordno=" & RecordNo.ToString.Trim) Then Return Server.HTTPTransferredData
    End Function

    Public Function GetMessageMimeWithoutAttachments(ByVal RecordNo As Integer) As String
        If Server.HTTPGet("getmessagepreview.xml?recordno=" & RecordNo.ToString.Trim) Then Return Server.HTTPTransferredData
    End Function

    Private CurrentPageNumber As Integer 'Current page number after a new view is created should be 0

    Public Function CreateView() As Integer
        Try
            If Server.HTTPGet("countmessages.xml?" & QueryString()) Then
                ' Val gives 0 for empty or non-numeric text, so such a reply leads to zero pages.
                TotalMessages = Val(Server.HTTPTransferredData)
                CurrentPageNumber = 0
                If TotalMessages > 0 Then
                    ' The / result is rounded when assigned to an Integer, so the next step adds a
                    ' page only when rounding went down. For example, 1200 / 500 = 2.4 rounds to
                    ' 2, and 2 * 500 < 1200 makes it 3, while 1300 / 500 = 2.6 already rounds to
                    ' 3.
                    TotalPages = TotalMessages / PageSize
                    If TotalPages * PageSize < TotalMessages Then TotalPages += 1
                    ' The first page asks for rows 1 to the smaller of PageSize and TotalMessages.
                    If Server.HTTPGet("getmessages.xml?" & QueryString(1, IIf(TotalMessages > PageSize, PageSize, TotalMessages))) Then
                        ' If this fetch fails, CurrentPageNumber stays 0, and the table keeps its
                        ' previous rows.
                        CurrentPageNumber = 1
                        SplitMessageSet()
                    End If
                Else
                    TotalPages = 0
                End If
            End If
        Catch
            SystemError(NameOf(clsMessageStoreView) & "." & NameOf(CreateView))
        End Try
    End Function

    Private Function GetMessagesPage() As Boolean
        Try
            ' The page number is clamped into 1..TotalPages. With no messages, TotalPages is 0, so
            ' the page becomes 0 here and then 1.
            If CurrentPageNumber > TotalPages Then CurrentPageNumber = TotalPages
            If CurrentPageNumber <= 0 Then CurrentPageNumber = 1
            Dim FromRow As Integer
            ' Page 3 of 1200 messages gives FromRow 1001 and ToRow 1500, which is cut back to
            ' 1200. On page 1, FromRow stays 0.
            If CurrentPageNumber > 1 Then FromRow = (CurrentPageNumber - 1) * PageSize + 1
            Dim ToRow As Integer = CurrentPageNumber * PageSize
            If ToRow > TotalMessages Then ToRow = TotalMessages
            If Server.HTTPGet("getmessages.xml?" & QueryString(FromRow, ToRow)) Then
                SplitMessageSet()
                Return True
            End If
        Catch
            SystemError(NameOf(clsMessageStoreView) & "." & NameOf(GetMessagesPage))
        End Try
    End Function

    Public Function NextPage() As Boolean
        ' At the last page nothing is fetched and the function returns False.
        If CurrentPageNumber < TotalPages Then
            CurrentPageNumber += 1
            Return GetMessagesPage()
        Else
            'End of page set
        End If
    End Function

    Public Function PreviousPage() As Boolean
        If CurrentPageNumber > 1 Then
            CurrentPageNumber -= 1
            Return GetMessagesPage()
        Else
            'End of page set
        End If
    End Function

    Public Property PageNumber As Integer
        Get
            Return CurrentPageNumber
        End Get
        Set(ByVal value As Integer)
            ' The value is clamped to 0..TotalPages before fetching, and GetMessagesPage then
            ' raises 0 to 1.
            If value < 0 Then value = 0
            If value > TotalPages Then value = TotalPages
            CurrentPageNumber = value
            GetMessagesPage()
        End Set
    End Property

    Private Sub SplitMessageSet()

        'The method allocated below offers the best speed and resource usage at the moment
        'We've got excellent speed to to fact the file is held in memory on the server
        'Line items will not be read into data table until required. They still need to be
        'read sequentially but this runs in a few microseconds

        Dim Lines() As String
        Dim Line() As String
        Dim r As DataRow

        Try
            'This method reading back row by row versus the bulk copy on the transfer proved to be significantly faster
            Lines = Split(Server.HTTPTransferredData, vbLf)
            CurrentMessageView.Rows.Clear()
            CurrentPageRows = UBound(Lines)
            For i As Short = 0 To CurrentPageRows
                ' Skips blank lines, such as the empty entry after a final line feed.
                If Lines(i).Length > 0 Then
                    Line = Split(Lines(i), vbTab)
                    r = CurrentMessageView.NewRow
                    r.Item("Record Number") = Val(Line(0))
                    r.Item("Importance") = Line(1)
                    r.Item("Attachments") = IIf(Line(2) = "Y", True, False)
                    r.Item("FolderID") = Line(3)
                    r.Item("From Address") = Line(4)
                    r.Item("Subject") = Line(5)
                    ' The date and time parts of the text are joined back into a string, which the
                    ' DateTime column converts when the value is stored.
                    r.Item("Message Date") = DateValue(Line(6)) & " " & TimeValue(Line(6))
                    r.Item("Process Date") = DateValue(Line(7)) & " " & TimeValue(Line(7))
                    r.Item("Flags") = Val(Line(8))
                    ' CBool throws on text it cannot read as a boolean. Any such error, or a line
                    ' with fewer than 12 fields, jumps to the Catch and leaves only the rows added
                    ' before it.
                    r.Item("Match") = CBool(Line(9))
                    r.Item("Success") = CBool(Line(10))
                    r.Item("Last Error") = Line(11)
                    CurrentMessageView.Rows.Add(r)
                End If
            Next
        Catch
            SystemError(NameOf(clsMessageStoreView) & "." & NameOf(SplitMessageSet))
        End Try
    End Sub

    Private Function QueryString(Optional ByVal FromRow As Long = 0, Optional ByVal ToRow As Long = 0) As String

        'Return uri query string to get view

        Dim s As String = ""
        ' With Resume Next, a failing step is skipped and the rest of the query string is still
        ' built.
        On Error Resume Next

        'AccountID and TriggerID

        If Not ForAccount Is Nothing Then
            s = "accountid=" & ForAccount.AccountID
            If Not ForTrigger Is Nothing Then s &= "&triggerid=" & ForTrigger.TriggerID
        End If

        'Date range

        s &= "&fromdate=" & Format(FromDate, "yyyy-MM-dd") & "&todate=" & Format(ToDate, "yyyy-MM-dd")

        s &= "&errorsonly=" & IIf(ShowMessagesWithErrorsOnly, "Y", "N")

        s &= "&matchesonly=" & IIf(ShowTriggerMatchesOnly, "Y", "N")

        ' SearchText is URL-encoded because it is free text placed in the query string.
        s &= "&searchtext=" & URLEncode(SearchText)

        If Not ForFolder Is Nothing Then s &= "&folderid=" & ForFolder.ID

        ' CreateView's count request uses the defaults, so it sends fromrow=0 and torow=0.
        s &= "&fromrow=" & FromRow & "&torow=" & ToRow

        Return s
    End Function

    Public Sub New()
        On Error Resume Next
        FromDate = DateSerial(2000, 1, 1)
        ToDate = Now.Date
        ' ForAccount and ForTrigger have no initializers, so both are Nothing here, and the view
        ' always starts on the logged-in user's INBox folder.
        If ForAccount Is Nothing And ForTrigger Is Nothing Then ForFolder = Users(Server.LoggedInUserID).INBox
        ' Cells are later set by column name, so the order of these Add calls only sets the
        ' display order.
        CurrentMessageView.Columns.Clear()
        CurrentMessageView.Columns.Add(colRecordNo)
        CurrentMessageView.Columns.Add(colImportance)
        CurrentMessageView.Columns.Add(colAttachments)
        CurrentMessageView.Columns.Add(colFolderID)
        CurrentMessageView.Columns.Add(colFromAddress)
        CurrentMessageView.Columns.Add(colSubject)
        CurrentMessageView.Columns.Add(colMessageDate)
        CurrentMessageView.Columns.Add(colProcessDate)
        CurrentMessageView.Columns.Add(colFlags)
        CurrentMessageView.Columns.Add(colMatch)
        CurrentMessageView.Columns.Add(colSuccess)
        CurrentMessageView.Columns.Add(colLastError)
    End Sub

End Class
