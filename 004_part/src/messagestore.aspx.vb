Imports System.Data
Imports System.Web
Imports Telerik.Web.UI

Partial Public Class messagestore
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Dim FieldsList As String = "RecordNo,AccountID,FolderID,Subject,FromAddress,ToAddress,Importance,Sensitivity,MessageDate,MessageFlags,ProcessedDate,TriggerID,TriggerMatch,TriggerSuccess,TriggerError,Attachments"
    Dim FirstSelect As Boolean = False
    Dim LastRecordSelected As Integer = 0

    Public RadGridPanel As String = ""
    Dim CurrentSession As SharedGlobals.structCurrentSession

    ''' <summary>
    ''' Runs on every request and stops early with a redirect to the login page when no session
    ''' object is stored; on postbacks only the session is reloaded, while everything inside the
    ''' IsPostBack check builds the page once per visit.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cook As HttpCookie
        Dim themename As String
        Dim BorderColor As String

        Try
            If Session.Item("Session") Is Nothing Then
                Response.Redirect("messagestorelogin.aspx")
                Exit Sub
            End If

            ' Each handler below changes this copy and then rebinds the grid; LoadData and the
            ' preview toggle store it back into session state so the filters survive the next
            ' request.
            Me.CurrentSession = Session.Item("Session")
            If Not Page.IsPostBack Then
                ' When the shared settings cannot be loaded, the page is left unbuilt rather than
                ' redirected.
                If SharedGlobals.InitSettings(False) = False Then
                    Exit Sub
                End If

                ' A theme passed on the query string overrides the session skin; ChangeTheme sends
                ' the user through the login page with this value.
                themename = GetQS("theme")
                If themename.Length > 0 Then
                    CurrentSession.Skin = themename
                End If

                ' The cookie remembers the last user, skin and preview choice for 90 days; any
                ' cookie error is ignored, so the page still renders without it.
                Try
                    cook = Request.Cookies("email2dbuser")
                    If cook Is Nothing Then
                        cook = New System.Web.HttpCookie("email2dbuser")
                    End If
                    cook.Values.Item("lastuser") = Me.CurrentSession.UserName
                    cook.Values.Item("skin") = Me.CurrentSession.Skin
                    ' The preview flag is stored as "y" or "n".
                    cook.Values.Item("preview") = IIf(Me.CurrentSession.ShowPreview = True, "y", "n")
                    cook.Expires = Now.Date.AddDays(90)
                    Response.Cookies.Add(cook)
                Catch
                End Try

                ' Skins not listed below, such as Metro, keep the initial border colour; the match
                ' is case-insensitive because the skin name is lowered first.
                Me.RadSkinManager1.Skin = Me.CurrentSession.Skin

                'Setup Theme Colors
                BorderColor = "#25A0DA"
                Select Case CurrentSession.Skin.ToLower
                    Case "default"
                        BorderColor = "#F6F6F6"
                    Case "windows7"
                        BorderColor = "#F1F5FB"
                    Case "black"
                        BorderColor = "#252525"
                    Case "hay"
                        BorderColor = "#DEE0C8"
                    Case "simple"
                        BorderColor = "#E4E4E4"
                End Select

                Me.Menu.BorderStyle = System.Web.UI.WebControls.BorderStyle.None
                Me.PaneTop.BackColor = Drawing.ColorTranslator.FromHtml(BorderColor)
                ' The reading pane starts collapsed whenever the preview setting is off.
                Me.PanePreview.Collapsed = Me.CurrentSession.ShowPreview = False

                ' The accounts panel and folder tree are only built on the first load; on
                ' postbacks the controls restore them from their own state.
                Me.FillAccountsPanel()
                Me.FillFolderTree()
                Me.FirstSelect = False


                Me.lblViewUrl.Value = Me.CurrentSession.ThisUser.OrganizationID

            End If
        Catch ex As System.Exception
            Response.Redirect("messagestorelogin.aspx")
        End Try

    End Sub

    ''' <summary>
    ''' Builds one panel item per account that is not a sample, with one child per trigger; a
    ''' child's value joins account and trigger IDs with a dot, for example "12.7", which
    ''' PanelAccounts_ItemClick splits apart again.
    ''' </summary>
    Private Sub FillAccountsPanel()
        Me.PanelAccounts.Items.Clear()

        Dim accnt As clsAccount
        Dim trig As clsAccountTrigger
        Dim rpi As Telerik.Web.UI.RadPanelItem
        Dim rpi2 As Telerik.Web.UI.RadPanelItem

        For Each accnt In CurrentSession.DBAccounts
            If accnt.Sample = False Then
                rpi = New Telerik.Web.UI.RadPanelItem()
                rpi.Text = accnt.Name
                rpi.Value = accnt.AccountID

                For Each trig In accnt.Triggers
                    rpi2 = New Telerik.Web.UI.RadPanelItem()
                    rpi2.Text = trig.Name
                    rpi2.Value = accnt.AccountID & "." & trig.TriggerID
                    rpi.Items.Add(rpi2)
                Next

                Me.PanelAccounts.Items.Add(rpi)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the tree with the organisation as root: organisation folders (no user ID) first, then
    ''' the current user's folders under a "User Messages" node that is attached last.
    ''' </summary>
    Private Sub FillFolderTree()
        Dim Node As Telerik.Web.UI.RadTreeNode
        Dim OrgNode As New Telerik.Web.UI.RadTreeNode()
        Dim NewNode As Telerik.Web.UI.RadTreeNode
        Dim XtraNode As Telerik.Web.UI.RadTreeNode
        Dim Actual As Boolean
        Dim Folder As clsUserFolder
        Dim UserNode As Telerik.Web.UI.RadTreeNode

        OrgNode.Value = Me.CurrentSession.ThisUser.OrganizationID
        OrgNode.Text = Me.CurrentSession.ThisUser.OrganizationName
        OrgNode.Expanded = True

        Me.Tree.Nodes.Clear()
        Me.Tree.Nodes.Add(OrgNode)

        'Add Folders
        UserNode = New Telerik.Web.UI.RadTreeNode("User Messages")
        UserNode.Expanded = True
        ' A folder whose parent cannot be found falls back to the root, so DBFolders must list a
        ' parent before its children for nesting to appear.
        For Each Folder In CurrentSession.DBFolders
            If Len(Folder.UserID) = 0 Then
                'Organization Folder
                If Folder.Parent.Length = 0 Then
                    Node = OrgNode
                Else
                    Node = Me.GetNodeByID(Folder.Parent)
                End If
                If Node Is Nothing Then Node = OrgNode
                XtraNode = New Telerik.Web.UI.RadTreeNode()
                XtraNode.Value = Folder.ID
                XtraNode.Text = Folder.Name
                Node.Nodes.Add(XtraNode)
                Node.Expanded = True
                ' Actual starts False, so the first organisation folder that has a parent becomes
                ' the selected node and the session's current folder; root-level folders are never
                ' picked.
                If Actual = False AndAlso Folder.Parent.Length > 0 Then
                    XtraNode.Selected = True
                    CurrentSession.CurrentFolderID = Folder.ID
                    Actual = True
                End If
            End If
        Next

        ' Only folders whose UserID equals the signed-in user's ID are shown here; other users'
        ' folders are skipped.
        For Each Folder In CurrentSession.DBFolders
            If Folder.UserID = CurrentSession.ThisUser.ID Then
                'User Folder
                If Len(Folder.Parent) = 0 Then
                    Node = UserNode
                Else
                    Node = Me.GetNodeByID(Folder.Parent)
                End If
                If Node Is Nothing Then Node = UserNode
                NewNode = New Telerik.Web.UI.RadTreeNode()
                NewNode.Value = Folder.ID
                NewNode.Text = Folder.Name
                Node.Nodes.Add(NewNode)
                Node.Expanded = True
            End If
        Next

        OrgNode.Nodes.Add(UserNode)

    End Sub

    ''' <summary>
    ''' Linear search over every node already in the tree, comparing node values to the folder ID;
    ''' returns Nothing when none matches, and On Error Resume Next keeps a failing enumeration from
    ''' raising, so callers substitute a default parent.
    ''' </summary>
    Private Function GetNodeByID(ByVal ID As String) As Telerik.Web.UI.RadTreeNode
        On Error Resume Next
        Dim Node As Telerik.Web.UI.RadTreeNode
        Dim Nodes As IEnumerator(Of Telerik.Web.UI.RadTreeNode)
        Dim NodeList As IEnumerable(Of Telerik.Web.UI.RadTreeNode) = Me.Tree.GetAllNodes

        GetNodeByID = Nothing
        Nodes = NodeList.GetEnumerator()
        While (Nodes.MoveNext())
            Node = Nodes.Current
            If Node.Value = ID Then
                GetNodeByID = Node
                Exit While
            End If
        End While
        If Nodes IsNot Nothing Then Nodes.Dispose()

    End Function

    ''' <summary>
    ''' Selecting a folder clears any account or trigger filter, so the grid is filtered by folder
    ''' alone; a node with an empty value is ignored.
    ''' </summary>
    Protected Sub Tree_NodeClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadTreeNodeEventArgs) Handles Tree.NodeClick
        'Filter grid by selected folder

        Dim ID As String = e.Node.Value

        If ID.Length = 0 Then Exit Sub

        Me.CurrentSession.CurrentFolderID = ID
        ' Choosing the organisation's sent-items folder switches queries, updates and deletes to
        ' the SentItems table instead of MessageStore.
        If ID = CurrentSession.ThisUser.Organization.SentItemsFolderID Then
            Me.CurrentSession.CurrentFolderIsSentItems = True
        Else
            Me.CurrentSession.CurrentFolderIsSentItems = False
        End If
        Me.CurrentSession.CurrentAccountID = ""
        Me.CurrentSession.CurrentTriggerID = ""

        Me.MessageGrid.Rebind()

    End Sub

    ''' <summary>
    ''' The value is split at the first dot: "12.7" gives account "12" and trigger "7", while "12"
    ''' alone gives the account with no trigger; the folder filter is cleared so the two kinds of
    ''' filter do not combine.
    ''' </summary>
    Protected Sub PanelAccounts_ItemClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadPanelBarEventArgs) Handles PanelAccounts.ItemClick
        'filter grid by AccountID, and optionally triggerid

        Dim Val As String = e.Item.Value
        Dim pos As Integer = Val.IndexOf(".")
        If pos > 0 Then
            Me.CurrentSession.CurrentAccountID = Val.Substring(0, pos)
            Me.CurrentSession.CurrentTriggerID = Val.Substring(pos + 1)
        Else
            Me.CurrentSession.CurrentAccountID = Val
            Me.CurrentSession.CurrentTriggerID = ""
        End If

        Me.CurrentSession.CurrentFolderID = ""
        Me.MessageGrid.Rebind()

    End Sub

    ''' <summary>
    ''' Called through NeedDataSource whenever the grid binds or is rebound; it picks the table from
    ''' the sent-items flag and lets MessageSetWhere fill both the WHERE text and the parameter
    ''' dictionary before either adapter is created.
    ''' </summary>
    Private Sub LoadData()
        Dim SQL As String = ""
        Dim dt As DataTable
        Dim da As SQLite.SQLiteDataAdapter
        Dim dbs As SQLite.SQLiteConnection
        Dim da2 As SqlClient.SqlDataAdapter
        Dim dbs2 As SqlClient.SqlConnection
        Dim Params As New Dictionary(Of String, String)
        Dim Param As KeyValuePair(Of String, String)

        If Me.CurrentSession.CurrentFolderIsSentItems = True Then
            ' Sent items are ordered by DateSent and stored messages by MessageDate, newest first
            ' in both cases.
            SQL = "SELECT " & Me.FieldsList & " FROM SentItems WHERE " & MessageSetWhere(Params) & " ORDER BY DateSent DESC"
        Else
            SQL = "SELECT " & Me.FieldsList & " FROM MessageStore WHERE " & MessageSetWhere(Params) & " ORDER BY MessageDate DESC"
        End If

        Try

            dt = New DataTable
            ' A server type of 99 selects SQLite; any other value uses SqlClient, and both
            ' branches bind the same named parameters.
            If SharedGlobals.DBServerType = 99 Then
                dbs = New SQLite.SQLiteConnection(Me.CurrentSession.DBConnectionString)
                da = New SQLite.SQLiteDataAdapter(SQL, dbs)
                For Each Param In Params
                    da.SelectCommand.Parameters.AddWithValue(Param.Key, Param.Value)
                Next
                ' Fill opens and closes the connection itself, so no explicit Open is needed
                ' before it.
                da.Fill(dt)
                dbs.Close()
            Else
                dbs2 = New SqlClient.SqlConnection(Me.CurrentSession.DBConnectionString)
                da2 = New SqlClient.SqlDataAdapter(SQL, dbs2)
                For Each Param In Params
                    da2.SelectCommand.Parameters.AddWithValue(Param.Key, Param.Value)
                Next
                da2.Fill(dt)
                dbs2.Close()
            End If

            Me.MessageGrid.DataSource = dt
            Session.Item("Session") = Me.CurrentSession

        Catch ex As System.Exception
            SharedGlobals.LastError = Err.Description
        End Try


    End Sub

    ''' <summary>
    ''' Returns the WHERE text and adds each value it references to Params, so the SQL never
    ''' contains user-typed text directly.
    ''' </summary>
    Private Function MessageSetWhere(ByVal Params As Dictionary(Of String, String)) As String
        Dim WhereClause As String = ""
        Dim NoAccountSelected As Boolean
        Dim IsPersonalFolder As Boolean
        Dim Search As String = ""

        ' The search box is read here on every bind, not only when its TextChanged event fires.
        Me.CurrentSession.CurrentSearchText = Me.txtSearch.Text
        If Me.CurrentSession.CurrentAccountID.Length = 0 Then NoAccountSelected = True
        If Me.CurrentSession.CurrentFolderID.Length > 0 Then
            Dim Folder As clsUserFolder = Me.CurrentSession.DBFolders.FolderFromID(Me.CurrentSession.CurrentFolderID)
            If Not Folder Is Nothing Then
                If Folder.UserID.Length = 0 Then IsPersonalFolder = True
            End If
        End If
        ' Search text is wrapped in wildcards for a contains match: "invoice" becomes "%invoice%"
        ' and "%inv" becomes "%inv%"; a single "%" stays as it is.
        If Me.CurrentSession.CurrentSearchText.Length > 0 Then
            Search = Me.CurrentSession.CurrentSearchText
            If Mid$(Search, 1, 1) <> "%" Then Search = "%" & Search
            If Mid$(Search, Search.Length, 1) <> "%" Then Search &= "%"
        End If

        ' A trigger filter alone decides the first condition; otherwise an account filter matches
        ' that account or rows whose AccountID is empty or "-".
        If Me.CurrentSession.CurrentTriggerID.Length > 0 Then
            WhereClause = "(TriggerID=@triggerid)"
            Params("@triggerid") = Me.CurrentSession.CurrentTriggerID
        Else
            If Me.CurrentSession.CurrentAccountID.Length > 0 Then
                If NoAccountSelected = False Then
                    WhereClause &= "(AccountID IN (@accountid,'','-'))"
                    Params("@accountid") = Me.CurrentSession.CurrentAccountID
                Else
                    If IsPersonalFolder = False Then
                        WhereClause &= "(AccountID=@userid)"
                        Params("@userid") = Me.CurrentSession.ThisUser.ID
                    End If
                End If
            End If
        End If

        ' The error and match toggles set from the menu are appended as extra conditions.
        If Me.CurrentSession.ErrorsOnly = True Then WhereClause &= " AND (TriggerSuccess=0)"
        If Me.CurrentSession.MatchesOnly = True Then WhereClause &= " AND (TriggerMatch<>0)"

        If Search.Length > 0 Then
            WhereClause &= " AND (Subject LIKE @search OR Keywords LIKE @search OR MessageDigest LIKE @search OR FromAddress LIKE @search OR ToAddress LIKE @search)"
            Params("@search") = Search
        End If

        ' Only folder IDs longer than one character add a folder condition.
        If Me.CurrentSession.CurrentFolderID.Length > 1 Then
            WhereClause &= " AND (FolderID=@folderid)"
            Params("@folderid") = Me.CurrentSession.CurrentFolderID
        End If

        ' The organisation condition is always added, so every query is limited to the signed-in
        ' user's organisation.
        WhereClause &= " AND (OrganizationID=@organizationid)"
        Params("@organizationid") = Me.CurrentSession.ThisUser.OrganizationID

        ' Removes a leading "AND" when no first condition was set: " AND (FolderID=@folderid) AND
        ' (OrganizationID=@organizationid)" trims to start with "AND ", and taking from position 5
        ' of the untrimmed text leaves " (FolderID=@folderid) AND
        ' (OrganizationID=@organizationid)".
        If Mid$(WhereClause.Trim, 1, 4) = "AND " Then WhereClause = Mid$(WhereClause, 5)

        Return WhereClause

    End Function

    ''' <summary>
    ''' MessageFlags is read from the row's data keys, so the grid must declare it as a key; any
    ''' value other than 2, which MarkAllAsRead writes for read messages, shows the row in bold.
    ''' </summary>
    Protected Sub MessageGrid_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles MessageGrid.ItemDataBound
        If TypeOf e.Item Is GridDataItem Then
            Dim Flags As Integer = Convert.ToInt32(e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("MessageFlags"))

            If Flags <> 2 Then e.Item.Font.Bold = True
        End If
    End Sub

    Protected Sub MessageGrid_NeedDataSource(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles MessageGrid.NeedDataSource
        Me.LoadData()
    End Sub

    ''' <summary>
    ''' After binding, selects a row when none is selected: the first row on a normal load, or after
    ''' a delete the first row whose record number is at or below the last deleted one.
    ''' </summary>
    Protected Sub MessageGrid_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MessageGrid.PreRender

        Try

            If Me.MessageGrid.SelectedItems.Count = 0 And Me.MessageGrid.Items.Count > 0 Then
                If Me.LastRecordSelected = 0 Then
                    Me.FirstSelect = True
                    Me.MessageGrid.Items(0).Selected = True
                    If Me.CurrentSession.ShowPreview = True Then
                        ' The preview URL carries organisation and record number, plus
                        ' "&sentitem=y" when the sent-items table is shown.
                        Dim RecNo As Integer = Convert.ToInt32((CType(CType(Me.MessageGrid.Items(0), Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("RecordNo"))
                        Me.PanePreview.ContentUrl = "viewmessage.aspx?orgid=" & Me.CurrentSession.ThisUser.OrganizationID & "&recordno=" & RecNo.ToString & IIf(Me.CurrentSession.CurrentFolderIsSentItems = True, "&sentitem=y", "")
                    End If
                Else
                    Dim itm As GridDataItem
                    Dim Rec As Integer
                    For Each itm In Me.MessageGrid.Items
                        Rec = Convert.ToInt32((CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("RecordNo"))
                        ' With rows in descending date order, deleting record 57 among rows 60 and
                        ' 55 selects row 55.
                        If Rec = Me.LastRecordSelected Or Rec < Me.LastRecordSelected Then
                            itm.Selected = True
                            Me.PanePreview.ContentUrl = "viewmessage.aspx?orgid=" & Me.CurrentSession.ThisUser.OrganizationID & "&recordno=" & Rec.ToString
                            Exit For
                        End If
                    Next
                End If
                ' Reset so only the request that performed the delete restores a selection.
                Me.LastRecordSelected = 0
            End If

        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Filter toggles flip the session flag, bold the menu item to show it is active and rebind;
    ''' theme items and logout leave the page by redirecting.
    ''' </summary>
    Protected Sub Menu_ItemClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadMenuEventArgs) Handles Menu.ItemClick

        Dim val As String = e.Item.Value
        Select Case val
            Case "miMarkAsRead"
                Me.MarkAllAsRead()
            Case "miReprocess"
                Me.ReprocessMessages()
            Case "miRemove"
                Me.DeleteMessages()
            Case "miMatched"
                Me.CurrentSession.MatchesOnly = Not Me.CurrentSession.MatchesOnly
                e.Item.Font.Bold = Me.CurrentSession.MatchesOnly
                Me.MessageGrid.Rebind()
            Case "miFailed"
                Me.CurrentSession.ErrorsOnly = Not Me.CurrentSession.ErrorsOnly
                e.Item.Font.Bold = Me.CurrentSession.ErrorsOnly
                Me.MessageGrid.Rebind()
            Case "miPreview"
                Me.CurrentSession.ShowPreview = Not Me.CurrentSession.ShowPreview
                Me.PanePreview.Collapsed = Not Me.CurrentSession.ShowPreview
                If Me.CurrentSession.ShowPreview Then
                    e.Item.Text = "Hide Reading Pane"
                Else
                    e.Item.Text = "Show Preview Pane"
                End If
                ' The preview toggle does not rebind, so the session is stored back here
                ' explicitly.
                Session("Session") = Me.CurrentSession
            Case "miThemeMetro"
                Me.ChangeTheme("Metro")
            Case "miThemeDefault"
                Me.ChangeTheme("Default")
            Case "miThemeBlue"
                Me.ChangeTheme("Windows7")
            Case "miThemeBlack"
                Me.ChangeTheme("Black")
            Case "miThemeGreen"
                Me.ChangeTheme("Hay")
            Case "miThemeSunset"
                Me.ChangeTheme("Simple")
            Case "miLogout"
                Session.Item("Session") = Nothing
                Response.Redirect("messagestorelogin.aspx")
        End Select
        ' Clears the menu selection so a clicked item does not stay highlighted.
        e.Item.Selected = False

    End Sub

    Private Sub ChangeTheme(ByVal Theme As String)
        Response.Redirect("messagestorelogin.aspx?theme=" & Theme)
    End Sub




    ''' <summary>
    ''' With UnRead False the target flag is 2, otherwise 0; nothing happens unless at least one row
    ''' is selected.
    ''' </summary>
    Private Sub MarkAllAsRead(Optional ByVal UnRead As Boolean = False)
        'Get Selected Grid Items
        If Me.MessageGrid.SelectedItems.Count = 0 Then Exit Sub
        Dim itm As GridDataItem
        Dim SqlStmtRead As String
        Dim DataConn As SqlClient.SqlConnection
        Dim dbcommand As SqlClient.SqlCommand
        Dim DBConnStr As SQLite.SQLiteConnection
        Dim dbcommand2 As SQLite.SQLiteCommand
        Dim RecordNo As Long
        Dim FlagCheck As Integer
        Dim NewFlags As Integer

        If UnRead = True Then
            NewFlags = 0
        Else
            NewFlags = 2
        End If

        ' The table follows the sent-items flag, and the flag value is written into the text while
        ' the record number is a parameter, so one command is reused for every row.
        SqlStmtRead = "UPDATE " & IIf(Me.CurrentSession.CurrentFolderIsSentItems, "SentItems", "MessageStore") & " SET MessageFlags = " & NewFlags.ToString & " WHERE RecordNo=@recordno"

        If SharedGlobals.DBServerType = 99 Then
            DBConnStr = New SQLite.SQLiteConnection(Me.CurrentSession.DBConnectionString)
            DBConnStr.Open()
            dbcommand2 = New SQLite.SQLiteCommand(SqlStmtRead, DBConnStr)
            dbcommand2.Parameters.Add("recordno", System.Data.DbType.Int32, 4)
        Else
            DataConn = New SqlClient.SqlConnection(Me.CurrentSession.DBConnectionString)
            DataConn.Open()
            dbcommand = New SqlClient.SqlCommand(SqlStmtRead, DataConn)
            dbcommand.Parameters.Add("recordno", SqlDbType.Int, 4)
        End If

        RecordNo = 0
        FlagCheck = 0
        ' Walks every grid row, skips rows already holding the target flag or with a record number
        ' of zero or less, and runs the update with the parameter value replaced per row.
        For Each itm In Me.MessageGrid.Items
            FlagCheck = Convert.ToInt32((CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("MessageFlags"))
            If FlagCheck <> NewFlags Then
                RecordNo = Convert.ToInt32((CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("RecordNo"))
                If RecordNo > 0 Then
                    If SharedGlobals.DBServerType = 99 Then
                        dbcommand2.Parameters(0).Value = RecordNo
                        dbcommand2.ExecuteNonQuery()
                    Else
                        dbcommand.Parameters(0).Value = RecordNo
                        dbcommand.ExecuteNonQuery()
                    End If
                End If
            End If
        Next itm

        ' Rebinding reloads the rows so the bold state reflects the new flags.
        Me.MessageGrid.Rebind()

    End Sub

    ''' <summary>
    ''' Sends one reprocess request per selected row, passing account, folder and record number, for
    ''' example "accountid=3&amp;folderid=F1&amp;recordno=9"; the server's reply is discarded.
    ''' </summary>
    Private Sub ReprocessMessages()
        'Get Selected Grid Items
        If Me.MessageGrid.SelectedItems.Count = 0 Then Exit Sub
        Dim itm As GridDataItem
        Dim RecordNo As Long
        Dim AccountID As String
        Dim FolderID As String

        RecordNo = 0
        AccountID = ""
        FolderID = ""
        For Each itm In Me.MessageGrid.SelectedItems
            RecordNo = Convert.ToInt32((CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("RecordNo"))
            AccountID = (CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("AccountID").ToString
            FolderID = (CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("FolderID").ToString
            Me.GetFromServer("reprocessmessage.xml", "accountid=" & AccountID & "&folderid=" & FolderID & "&recordno=" & RecordNo)
        Next itm

    End Sub

    ''' <summary>
    ''' Deletes each selected row by record number from the table chosen by the sent-items flag,
    ''' reusing one parameterised command; any error stops the loop silently and skips the rebind.
    ''' </summary>
    Private Sub DeleteMessages()
        'Get Selected Grid Items
        Dim itm As GridDataItem
        Dim SqlStmtDelete As String

        Try

            If Me.MessageGrid.SelectedItems.Count = 0 Then Exit Sub
            SqlStmtDelete = "DELETE FROM " & IIf(Me.CurrentSession.CurrentFolderIsSentItems, "SentItems", "MessageStore") & " WHERE RecordNo=@recordno"

            Dim DataConnection As SQLite.SQLiteConnection
            Dim DataConnection2 As SqlClient.SqlConnection
            Dim CreateCommand As New SQLite.SQLiteCommand
            Dim CreateCommand2 As New SqlClient.SqlCommand
            If SharedGlobals.DBServerType = 99 Then
                DataConnection = New SQLite.SQLiteConnection(Me.CurrentSession.DBConnectionString)
                DataConnection.Open()
                CreateCommand = New SQLite.SQLiteCommand(SqlStmtDelete, DataConnection)
                CreateCommand.Parameters.Add("recordno", System.Data.DbType.Int32, 4)
            Else
                DataConnection2 = New SqlClient.SqlConnection(Me.CurrentSession.DBConnectionString)
                DataConnection2.Open()
                CreateCommand2 = New SqlClient.SqlCommand(SqlStmtDelete, DataConnection2)
                CreateCommand2.Parameters.Add("recordno", SqlDbType.Int, 4)
            End If

            Dim RecordNo As Long = 0
            For Each itm In Me.MessageGrid.SelectedItems
                RecordNo = Convert.ToInt32((CType(CType(itm, Object), Telerik.Web.UI.GridEditableItem)).GetDataKeyValue("RecordNo"))
                If RecordNo > 0 Then
                    If SharedGlobals.DBServerType = 99 Then
                        CreateCommand.Parameters(0).Value = RecordNo
                        CreateCommand.ExecuteNonQuery()
                    Else
                        CreateCommand2.Parameters(0).Value = RecordNo
                        CreateCommand2.ExecuteNonQuery()
                    End If
                End If
            Next itm
            ' Keeps the last processed record number so PreRender can select the neighbouring row
            ' after the grid rebinds.
            Me.LastRecordSelected = CInt(RecordNo)

            If SharedGlobals.DBServerType = 99 Then
                DataConnection.Close()
            Else
                DataConnection2.Close()
            End If
            Me.MessageGrid.Rebind()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Builds the request path by appending the session's URL-encoded user name and password with
    ''' "?" or "&amp;" depending on whether PageName already has a query string, then appends
    ''' QueryString unchanged; errors come back as text starting with "Error:" rather than being
    ''' thrown.
    ''' </summary>
    Public Function GetFromServer(ByVal PageName As String, ByVal QueryString As String) As String
        Dim Result As String
        Dim strmReader As System.IO.StreamReader
        Dim strmResponse As System.IO.Stream

        Try

            'Connect to the Email2DB server and read the response
            If InStr(1, PageName, "?") = 0 Then
                PageName &= "?username=" & HttpUtility.UrlEncode(CurrentSession.UserName) & "&password=" & HttpUtility.UrlEncode(CurrentSession.Password)
            Else
                PageName &= "&username=" & HttpUtility.UrlEncode(CurrentSession.UserName) & "&password=" & HttpUtility.UrlEncode(CurrentSession.Password)
            End If
            PageName &= "&" & QueryString
            ' Guarantees exactly one slash between the base URL and the page name, and stores the
            ' corrected URL in the session copy.
            If Right(Me.CurrentSession.Email2DBURL, 1) <> "/" Then Me.CurrentSession.Email2DBURL &= "/"

            ' The callback is set on ServicePointManager, which applies to every HTTPS request
            ' made by the process, not just this one.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback
            Dim CreateRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(Me.CurrentSession.Email2DBURL & PageName)
            CreateRequest.KeepAlive = False
            strmResponse = CreateRequest.GetResponse.GetResponseStream()
            ' Reading the response stream times out after 1000 milliseconds.
            strmResponse.ReadTimeout = 1000

            strmReader = New System.IO.StreamReader(strmResponse)
            Result = strmReader.ReadToEnd()
            strmReader.Close()
            strmResponse.Close()

        Catch
            Result = "Error:" & Err.Description
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors.
    ''' </summary>
    Public Function RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Stores the new search text and rebinds; MessageSetWhere then builds the LIKE condition from
    ''' the same box.
    ''' </summary>
    Protected Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        Me.CurrentSession.CurrentSearchText = Me.txtSearch.Text
        Me.MessageGrid.Rebind()
    End Sub

    ''' <summary>
    ''' Returns an empty string when the request has no query string or the key is missing: a
    ''' missing key makes ToString fail, and On Error Resume Next leaves the earlier empty value in
    ''' place.
    ''' </summary>
    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        GetQS = ""
        If Request.QueryString.Keys.Count > 0 Then
            GetQS = Request.QueryString.Item(Key).ToString
            If GetQS Is Nothing Then GetQS = ""
        End If

    End Function


End Class
