Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation

Namespace Helpers
''' <summary>
''' Wraps one Lync client obtained at construction. Connect attaches the client event handlers,
''' starts initialization if needed and then begins sign-in. CloseClient signs out and then shuts
''' down through chained callbacks. Errors are not thrown to the caller; they are reported through
''' the ConnectionFailed event.
''' </summary>
Public Class LyncConnectionHelper

    Private m_EventAgg As Caliburn.Micro.IEventAggregator
    Private m_lyncClient As LyncClient
    ''' <summary>
    ''' Set to True only in InitCallback, after EndInitialize succeeds.
    ''' </summary>
    Private m_isLyncInit As Boolean = False

    Public ReadOnly Property ClientStatus() As ClientState
        Get
            Return m_lyncClient.State
        End Get
    End Property

    Public ReadOnly Property LocalClient() As LyncClient
        Get
            Return m_lyncClient
        End Get
    End Property

    Private m_FirstRun As Boolean
    Public Property FirstRun() As Boolean
        Get
            Return m_FirstRun
        End Get
        Set(ByVal value As Boolean)
            m_FirstRun = value
        End Set
    End Property

    Private m_SaveUserPassword As Boolean
    Public Property SaveUserPassword() As Boolean
        Get
            Return m_SaveUserPassword
        End Get
        Set(ByVal value As Boolean)
            m_SaveUserPassword = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance always has m_lyncClient as Nothing, so GetClient(False) always runs here. It
    ''' is outside any Try, so its exceptions reach the caller, unlike in Connect.
    ''' </summary>
    Public Sub New(ByVal evtAgg As Caliburn.Micro.IEventAggregator)
        m_EventAgg = evtAgg

        If (m_lyncClient Is Nothing) Then
            m_lyncClient = LyncClient.GetClient(False)
            m_FirstRun = True
        End If
    End Sub

    ''' <summary>
    ''' The credentials are kept in fields because the CredentialRequested and StateChanged handlers
    ''' need them later, after this call has returned.
    ''' </summary>
    Public Sub Connect(ByVal UserDomain As String, ByVal UserUri As String, ByVal UserPassword As String, ByVal SavePassword As Boolean)
        ' Save our user password
        m_UserSip = UserUri
        m_UserDomain = UserDomain
        m_UserPassword = UserPassword

        Try
            If (Not m_lyncClient Is Nothing) Then
                ' Removing each handler before adding it means repeated Connect calls leave
                ' exactly one subscription. Removing a handler that was never attached does
                ' nothing.
                RemoveHandler m_lyncClient.StateChanged, AddressOf LyncClient_ClientStateChanged
                RemoveHandler m_lyncClient.SignInDelayed, AddressOf LyncClient_SigninDelayed
                RemoveHandler m_lyncClient.CredentialRequested, AddressOf LyncClient_CredentialRequested
                AddHandler m_lyncClient.StateChanged, AddressOf LyncClient_ClientStateChanged
                AddHandler m_lyncClient.SignInDelayed, AddressOf LyncClient_SigninDelayed
                AddHandler m_lyncClient.CredentialRequested, AddressOf LyncClient_CredentialRequested
                SetStatusBarText("Logging in to Microsoft Lync Client ... ")
                ' Mouse.OverrideCursor must be set on the UI thread, so calls from other threads
                ' are marshalled through the Dispatcher at Background priority.
                If (Windows.Application.Current.Dispatcher.CheckAccess()) Then
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                Else
                    Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub() System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait))
                End If
                ' BeginInitialize returns at once, so SignIn usually finds the client not yet
                ' SignedOut and starts nothing. Sign-in then happens in
                ' LyncClient_ClientStateChanged once initialization moves the client to SignedOut
                ' in suppressed mode.
                If (m_lyncClient.State = ClientState.Uninitialized) Then
                    m_lyncClient.BeginInitialize(AddressOf InitCallback, Nothing)
                    SignIn(m_UserSip, m_UserDomain, m_UserPassword, SavePassword)
                Else
                    SignIn(m_UserSip, m_UserDomain, m_UserPassword, SavePassword)
                End If

            End If
        Catch ex As ClientNotFoundException
            Dim msg As String = ex.Message
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = msg
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        Catch ex As NotStartedByUserException
            Dim msg As String = ex.Message
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = msg
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        Catch ex As Exception
            Dim msg As String = ex.Message
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = msg
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        End Try
    End Sub

    ''' <summary>
    ''' SignedIn leads to sign-out, whose callback then shuts down. SignedOut leads straight to
    ''' shutdown. Any other state does nothing.
    ''' </summary>
    Public Sub CloseClient()
        Try
            If (Not m_lyncClient Is Nothing) Then
                If (m_lyncClient.State = ClientState.SignedIn) Then
                    m_lyncClient.BeginSignOut(AddressOf SignOutCallback, Nothing)
                ElseIf (m_lyncClient.State = ClientState.SignedOut) Then
                    ShutClientDown()
                End If
            End If
        Catch ex As Exception
            Dim msg As String = ex.Message
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = msg
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        Finally
            ' The handlers are detached right away, before the asynchronous sign-out finishes, so
            ' the SignedOut state reached during closing does not trigger a new sign-in.
            RemoveHandler m_lyncClient.SignInDelayed, AddressOf LyncClient_SigninDelayed
            RemoveHandler m_lyncClient.CredentialRequested, AddressOf LyncClient_CredentialRequested
            RemoveHandler m_lyncClient.StateChanged, AddressOf LyncClient_ClientStateChanged
        End Try
    End Sub

    Private Sub SignIn(ByVal UserUri As String, ByVal Domain As String, ByVal Password As String, ByVal SavePassword As Boolean)
        Try
            ' The choice is stored so that later credential submissions and automatic re-sign-ins
            ' use the same save setting.
            SaveUserPassword = SavePassword

            If (m_lyncClient.State = ClientState.SignedOut) Then
                ' Only the sign-in address is passed; the user name and password are Nothing. The
                ' password is supplied when the client raises CredentialRequested.
                m_lyncClient.BeginSignIn(UserUri, Nothing, Nothing, AddressOf SignInCallback, Nothing)
            End If
        Catch ex As Exception
            Dim msg As String = ex.Message
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = msg
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        End Try
    End Sub

    Private Sub ShutClientDown()
        Try
            m_lyncClient.BeginShutdown(AddressOf ShutdownCallback, Nothing)
        Catch ex As Exception
            Dim msg As String = ex.Message
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = msg
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        End Try
    End Sub

#Region "Status Bar Helper"
    ''' <summary>
    ''' The event aggregator delivers the StatusTextEvent to whichever subscribers display status
    ''' text.
    ''' </summary>
    Private Sub SetStatusBarText(ByVal StatusMessage As String)
        Dim statusEvt As New StatusTextEvent()
        statusEvt.StatusText = StatusMessage

        m_EventAgg.Publish(statusEvt)
    End Sub
#End Region

#Region "Local Variables"
    Private m_UserDomain As String
    Private m_UserSip As String
    Private m_UserPassword As String
#End Region

#Region "Event Handling"
    Public Event ConnectionFailed(ByVal Sender As Object, ByVal e As ConnectionFailedEventArgs)

    Protected Overridable Sub OnConnectionFailed(ByVal e As ConnectionFailedEventArgs)
        RaiseEvent ConnectionFailed(Me, e)
    End Sub
#End Region

#Region "LyncClientEvents"
    ' State changed
    Private Sub LyncClient_ClientStateChanged(ByVal source As Object, ByVal data As ClientStateChangedEventArgs)
        ' Sign-in is started again only when the client is in UI suppression mode.
        If (data.NewState = ClientState.SignedOut) Then
            If (m_lyncClient.InSuppressedMode) Then
                SignIn(m_UserSip, m_UserDomain, m_UserPassword, SaveUserPassword)
            End If
        End If
    End Sub
    ' Credentials requested
    Private Sub LyncClient_CredentialRequested(ByVal sender As Object, ByVal e As CredentialRequestedEventArgs)
        ' Only SignIn requests are answered, with the address and password stored by Connect;
        ' other credential types get no reply.
        If (e.Type = CredentialRequestedType.SignIn) Then
            e.Submit(m_UserSip, m_UserPassword, SaveUserPassword)
        End If
    End Sub

    Private Sub LyncClient_SigninDelayed(ByVal sender As Object, ByVal e As SignInDelayedEventArgs)
    End Sub

#End Region

#Region "LyncClientAsyncMethodCallbacks"

    Private Sub InitCallback(ByVal ar As IAsyncResult)
        Try
            ' EndInitialize rethrows any initialization error, which is reported through
            ' ConnectionFailed and leaves m_isLyncInit False.
            m_lyncClient.EndInitialize(ar)
            m_isLyncInit = True
        Catch ex As Exception
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = ex.Message
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        End Try
    End Sub

    Private Sub SignOutCallback(ByVal ar As IAsyncResult)
        m_lyncClient.EndSignOut(ar)
        ' Shutdown starts only after sign-out has completed.
        ShutClientDown()
    End Sub

    Private Sub SignInCallback(ByVal ar As IAsyncResult)
        Try
            ' EndSignIn surfaces any error from the asynchronous sign-in, such as rejected
            ' credentials.
            m_lyncClient.EndSignIn(ar)
        Catch ex As Exception
            Dim connEx As New ConnectionFailedEventArgs()

            connEx.ErrorMessage = ex.Message
            connEx.ErrorException = ex

            OnConnectionFailed(connEx)
        End Try
    End Sub

    Private Sub ShutdownCallback(ByVal ar2 As IAsyncResult)
        m_lyncClient.EndShutdown(ar2)
    End Sub

#End Region

End Class

''' <summary>
''' ErrorException is typed as Object but is always assigned the caught exception.
''' </summary>
Public Class ConnectionFailedEventArgs
    Inherits EventArgs

    Public Property ErrorMessage() As String
    Public Property ErrorException() As Object

End Class
End Namespace
