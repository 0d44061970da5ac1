Imports Telerik.Web.UI

Partial Class messagestorelogin
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Filled on each login attempt and stored in session state under the key "Session" for
    ''' messagestore.aspx.
    ''' </summary>
    Private CurrentSession As SharedGlobals.structCurrentSession

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error Resume Next

        ' Only the first load fills the footer and the remembered user name, so postbacks keep
        ' what the user typed.
        If Not Page.IsPostBack Then

            If Not SharedGlobals.InitSettings(False) Then Exit Sub

            linkQUAROVIO.Text = "&copy;&nbsp;Seldelio Software " & Year(Now())
            linkQUAROVIO.NavigateUrl = "http://www.seldelio-software.example"
            linkQUAROVIO.Target = "_blank"

            ' Last user
            Dim LastCookie As HttpCookie

            ' The email2dbuser cookie's lastuser value prefills the user box and moves focus to
            ' the password. A missing cookie or empty value leaves focus on the user box.
            LastCookie = Request.Cookies("email2dbuser")
            If LastCookie IsNot Nothing Then
                Dim ThisSetting As String = LastCookie.Values("lastuser")
                If Not String.IsNullOrEmpty(ThisSetting) Then
                    txtUser.Text = ThisSetting
                    txtPassword.Focus()
                Else
                    txtUser.Focus()
                End If
            Else
                txtUser.Focus()
            End If

        End If
    End Sub

    Protected Sub btnLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogin.Click
        Try
            ' An empty user name returns silently, without setting lblError.
            If txtUser.Text.Length = 0 Then Exit Sub
            If Not SharedGlobals.InitSettings(False) Then
                lblError.Text = "Could not init settings."
                Exit Sub
            End If

            Dim LastCookie As HttpCookie

            LastCookie = Request.Cookies("email2dbuser")
            ' A fresh cookie here only gives the Values lookups below an object to read, so theme
            ' and preview fall back to their defaults. It is not added to Response.Cookies in this
            ' method.
            If LastCookie Is Nothing Then
                LastCookie = New HttpCookie("email2dbuser")
            End If

            ' Create the current session info holder
            CurrentSession = Nothing
            CurrentSession.Email2DBURL = SharedGlobals.Email2DBURL
            CurrentSession.DBAccounts = New COLAccounts
            CurrentSession.DBFolders = New COLFolders
            CurrentSession.DBType = SharedGlobals.DBType
            CurrentSession.DBServerType = SharedGlobals.DBServerType
            CurrentSession.DBConnectionString = SharedGlobals.DBConnectionString
            CurrentSession.UserName = txtUser.Text
            CurrentSession.Password = txtPassword.Text
            CurrentSession.CurrentAccountID = ""
            CurrentSession.CurrentTriggerID = ""
            CurrentSession.CurrentSearchText = ""
            CurrentSession.CurrentFolderID = ""
            CurrentSession.ShowPreview = True


            ' The skin comes from the cookie's lasttheme value and defaults to "Metro". A theme
            ' query value read later overrides both.
            CurrentSession.Skin = LastCookie.Values("lasttheme")
            If String.IsNullOrEmpty(CurrentSession.Skin) Then
                CurrentSession.Skin = "Metro"
            End If

            Dim ThisString As String = LastCookie.Values("preview")
            ' A missing preview value counts as "y"; any other value, such as "n", turns the
            ' preview off.
            If String.IsNullOrEmpty(ThisString) Then ThisString = "y"
            If ThisString <> "y" Then CurrentSession.ShowPreview = False

            ' Session state is written only after the credentials match, so a failed login leaves
            ' any existing session entry untouched.
            CurrentSession.ThisUser = SharedGlobals.MetaGetUser(CurrentSession.UserName, CurrentSession.Password)
            If CurrentSession.ThisUser Is Nothing Then
                lblError.Text = "Your username or password is incorrect."
                Exit Sub
            End If
            CurrentSession.ThisOrg = SharedGlobals.MetaGetOrganization(CurrentSession.ThisUser.OrganizationName)
            ' Accounts are loaded by organization ID and folders by user, each as XML into the
            ' fresh collections created above.
            CurrentSession.DBAccounts.XML = SharedGlobals.MetaGetAccountsXML(CurrentSession.ThisUser.OrganizationID, True)
            CurrentSession.DBFolders.XML = SharedGlobals.MetaGetFoldersXML(CurrentSession.ThisUser)

            ' A query string such as ?theme=Black takes precedence over the cookie setting.
            Dim ThisTheme As String = GetQS("theme")
            If ThisTheme.Length > 0 Then
                CurrentSession.Skin = ThisTheme
            End If

            Session("Session") = CurrentSession
            ' Passing True ends the current response after the redirect, so nothing after this
            ' line runs.
            Response.Redirect("messagestore.aspx", True)
        Catch
            ' Err.Description holds the message of the caught exception, which is shown to the
            ' user as is.
            lblError.Text = Err.Description
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as the other page. It returns "" for an empty query string or a missing key,
    ''' because On Error Resume Next skips the failed ToString call.
    ''' </summary>
    Private Function GetQS(ByVal Key As String) As String
        On Error Resume Next
        Dim Answer As String = ""
        If Request.QueryString.Keys.Count > 0 Then
            Answer = Request.QueryString(Key).ToString
            If Answer Is Nothing Then Answer = ""
        End If
        Return Answer
    End Function

End Class
