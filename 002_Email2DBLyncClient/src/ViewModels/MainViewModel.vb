' Acts as the main window's view model, wired by dependency injection, and drives the
' application's startup. LoadedAction runs the login dialog, builds MainSettingsViewModel and,
' once its LyncLoginValid turns true, MainSettingsVm_PropertyChanged connects to the Lync client,
' checks the web service and builds ContactsViewModel. Child shows whichever user control Launch
' creates by name from the UserControls map filled in the constructor. Messages arrive through the
' event aggregator's IHandle implementations and go out through Publish. Failures become
' ErrorLogEvent objects that RaiseAndLogErrorMsg shows in a modal dialog and appends to the error
' log.
Imports Caliburn.Micro
Imports System.ComponentModel.Composition
Imports System
Imports System.Reflection
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Email2DBLyncClient.Helpers
Imports Email2DBLyncClient.Models
Imports Email2DBLyncClient.UserControls.ViewModels
Imports Email2DBLyncClient.UserControls.Views
Imports Email2DBCore
Namespace ViewModels
    ''' <summary>
    ''' Exported under its own type so the importing constructor below receives the window manager
    ''' and the event aggregator from composition; subscribing in that constructor is what routes
    ''' the five handled message types here.
    ''' </summary>
    <Export(GetType(MainViewModel))>
    Public Class MainViewModel
        Inherits PropertyChangedBase
        Implements IHandle(Of StatusTextEvent)
        Implements IHandle(Of ErrorLogEvent)
        Implements IHandle(Of UpdateCurrentSettingsForContactVmEvent)
        Implements IHandle(Of ShowSettingsViewEvent)
        Implements IHandle(Of MinimizeAndRunEvent)
        ''' <summary>
        ''' Used for the login dialog and every error dialog; it is set before anything in the
        ''' constructor can fail, so even constructor errors can be shown.
        ''' </summary>
        Private ReadOnly m_WindowManager As IWindowManager


#Region "Variables"
        ''' <summary>
        ''' Shared aggregator used both to receive the handled messages and to publish minimize and
        ''' show-settings requests; LyncConnectionHelper and ContactsViewModel receive the same
        ''' instance.
        ''' </summary>
        Private m_EventAgg As IEventAggregator
        ''' <summary>
        ''' One-shot flag read only by the MainSettingsVm setter: when True, the next real change
        ''' skips its PropertyChanged notification, and the setter then resets the flag to False.
        ''' </summary>
        Private SuppressPropertyChange As Boolean = False

        ''' <summary>
        ''' WithEvents field, so each new helper assigned by GetLyncInstance is hooked to
        ''' m_lch_ConnectionFailed automatically.
        ''' </summary>
        Private WithEvents m_lch As LyncConnectionHelper
        ''' <summary>
        ''' WithEvents field, so assigning a new login dialog view model in OpenLoginDialog also
        ''' hooks m_ldvm_OnLoginValid, which is the only place Em2DbLoginValid is set.
        ''' </summary>
        Private WithEvents m_ldvm As Dialogs.LoginDialog.ViewModels.LoginDialogViewModel
        ''' <summary>
        ''' Becomes True only in LoadedAction after a valid core login; ExitAppCommand cannot
        ''' execute until then.
        ''' </summary>
        Private m_IsLoaded As Boolean
        ''' <summary>
        ''' Set True by GetLyncInstance when the Lync sign-in configuration reports a saved
        ''' password; nothing here resets it to False.
        ''' </summary>
        Private m_LyncPasswordSaved As Boolean = False
        ''' <summary>
        ''' Holds the last value reported by the login dialog's OnLoginValid event; LoadedAction
        ''' reads it right after the dialog returns.
        ''' </summary>
        Private m_Em2DbLoginValid As Boolean
        Private m_Tooltips As Tooltips
        ''' <summary>
        ''' Maps each type name found under the UserControls.Views namespace to its namespace, so
        ''' Launch can build a full type name from a short name.
        ''' </summary>
        Private m_UserControls As Dictionary(Of String, String)

        Private m_StatusBarAppStatus As String

        Private m_Child As FrameworkElement

        Private m_MainViewState As Windows.WindowState

        ''' <summary>
        ''' Created in LoadedAction after a valid core login and stays Nothing before that; several
        ''' members below read it without a null check.
        ''' </summary>
        Private m_MainSettingsVm As MainSettingsViewModel
        Private m_ContactsVm As ContactsViewModel

        Private m_ShowMainSettingsCommand As ICommand
        Private m_ExitAppCommand As ICommand

#End Region

#Region "Properties"

        ''' <summary>
        ''' Delegates to the settings view model and reports False while that view model has not
        ''' been created yet.
        ''' </summary>
        Public ReadOnly Property LyncLoginValid As Boolean
            Get
                If MainSettingsVm Is Nothing Then Return False
                Return MainSettingsVm.LyncLoginValid
            End Get
        End Property


        ''' <summary>
        ''' Plain flag with no change notification, so bindings to it are not refreshed when
        ''' GetLyncInstance sets it.
        ''' </summary>
        Property LyncPasswordSaved As Boolean
            Get
                Return m_LyncPasswordSaved
            End Get
            Set(value As Boolean)
                m_LyncPasswordSaved = value
            End Set
        End Property

        Property EventAgg As IEventAggregator
            Get
                Return m_EventAgg
            End Get
            Set(ByVal value As IEventAggregator)
                m_EventAgg = value
            End Set
        End Property

        ''' <summary>
        ''' Setter raises PropertyChanged only when the reference actually changes, judged by
        ''' Equals; assigning Nothing over an existing value also counts as a change.
        ''' </summary>
        Property MainSettingsVm As MainSettingsViewModel
            Get
                Return Me.m_MainSettingsVm
            End Get
            Set(ByVal value As MainSettingsViewModel)
                ' First branch covers an existing value, where assigning an equal view model
                ' leaves the field and the suppression flag untouched.
                If Me.m_MainSettingsVm IsNot Nothing Then
                    If Not Me.m_MainSettingsVm.Equals(value) Then
                        Me.m_MainSettingsVm = value
                        If Not SuppressPropertyChange Then
                            NotifyOfPropertyChange("MainSettingsVm")
                        End If
                        SuppressPropertyChange = False
                    End If
                Else
                    Me.m_MainSettingsVm = value
                    If Not SuppressPropertyChange Then
                        NotifyOfPropertyChange("MainSettingsVm")
                    End If
                    SuppressPropertyChange = False
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same change-only notification rule as MainSettingsVm, without the suppression flag.
        ''' </summary>
        Property ContactsVm As ContactsViewModel
            Get
                Return Me.m_ContactsVm
            End Get
            Set(value As ContactsViewModel)
                If Me.m_ContactsVm IsNot Nothing Then
                    If Not Me.m_ContactsVm.Equals(value) Then
                        Me.m_ContactsVm = value
                        NotifyOfPropertyChange("ContactsVm")
                    End If
                Else
                    Me.m_ContactsVm = value
                    NotifyOfPropertyChange("ContactsVm")
                End If

            End Set
        End Property

        ''' <summary>
        ''' Holds the user control built by Launch; replacing it raises PropertyChanged, so bound
        ''' content switches between settings and contacts views.
        ''' </summary>
        Public Property Child As FrameworkElement
            Get
                Return m_Child
            End Get
            Set(ByVal value As FrameworkElement)
                If Me.m_Child IsNot Nothing Then
                    If Not Me.m_Child.Equals(value) Then
                        Me.m_Child = value
                        NotifyOfPropertyChange("Child")
                    End If
                Else
                    Me.m_Child = value
                    NotifyOfPropertyChange("Child")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shared tooltip set handed to the login dialog, the settings view model and the contacts
        ''' view model; unlike the other view model properties, it raises no change notification.
        ''' </summary>
        Property Tooltips As Tooltips
            Get
                Return Me.m_Tooltips
            End Get
            Set(value As Tooltips)
                If Me.m_Tooltips IsNot Nothing Then
                    If Not Me.m_Tooltips.Equals(value) Then
                        Me.m_Tooltips = value
                    End If
                Else
                    Me.m_Tooltips = value
                End If
            End Set
        End Property

        Private Property IsLoaded As Boolean
            Get
                Return m_IsLoaded
            End Get
            Set(ByVal value As Boolean)
                m_IsLoaded = value
            End Set
        End Property

        ''' <summary>
        ''' Written only from the login dialog's OnLoginValid event, so its value depends on that
        ''' dialog raising the event before OpenLoginDialog returns.
        ''' </summary>
        Private Property Em2DbLoginValid As Boolean
            Get
                Return m_Em2DbLoginValid
            End Get
            Set(ByVal value As Boolean)
                m_Em2DbLoginValid = value
            End Set
        End Property

        ''' <summary>
        ''' Filled once in the constructor; stays Nothing if the reflection scan throws before the
        ''' dictionary is created, in which case Launch fails inside its own Try and returns
        ''' Nothing.
        ''' </summary>
        Private Property UserControls As Dictionary(Of String, String)
            Get
                Return m_UserControls
            End Get
            Set(ByVal value As Dictionary(Of String, String))
                m_UserControls = value
            End Set
        End Property


        Property ShowMainSettingsCommand As ICommand
            Get
                Return m_ShowMainSettingsCommand
            End Get
            Set(value As ICommand)
                m_ShowMainSettingsCommand = value
            End Set
        End Property

        ''' <summary>
        ''' Enables the settings command only after LoadedAction has created MainSettingsVm, that is
        ''' after a successful core login.
        ''' </summary>
        Private Function CanExecuteShowMainSettingsCommand() As Boolean
            If MainSettingsVm IsNot Nothing Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Does not change Child itself; it publishes a request carrying Minimize = False and the
        ''' view name "Settings" for whichever subscriber handles MinimizeFromViewEvent.
        ''' </summary>
        Private Sub ExecuteShowMainSettingsCommand()
            Dim mefve As New MinimizeFromViewEvent With {.Minimize = False, .UcView = "Settings"}
            EventAgg.Publish(mefve)
        End Sub


        Property ExitAppCommand As ICommand
            Get
                Return m_ExitAppCommand
            End Get
            Set(value As ICommand)
                m_ExitAppCommand = value
            End Set
        End Property

        ''' <summary>
        ''' Exit stays disabled until LoadedAction has finished a valid login and set IsLoaded.
        ''' </summary>
        Private Function CanExecuteExitAppCommand() As Boolean
            If IsLoaded Then
                Return True
            End If
            Return False
        End Function

        Private Sub ExecuteExitAppCommand()
            My.Application.Shutdown()
        End Sub


#End Region

#Region "Constructor"

        ''' <summary>
        ''' Order matters: the window manager is stored before the reflection scan so
        ''' RaiseAndLogErrorMsg can show a dialog if the scan fails, and the aggregator is
        ''' subscribed only after that.
        ''' </summary>
        <ImportingConstructor()>
        Public Sub New(windowManager As IWindowManager, evtAgg As IEventAggregator)
            IsLoaded = False
            ' Keep a ref to the window manager service
            m_WindowManager = windowManager
            WriteToLogFile("Email2DB Lync Client - started.")
            Try
                ' Loaded assemblies are filtered by a substring of their full name; FirstOrDefault
                ' below takes the first match, and if there is none GetTypes is called on Nothing
                ' and the Catch reports the error.
                Dim assm = From asm As Assembly In
                    AppDomain.CurrentDomain.GetAssemblies()
                    Where asm.FullName.Contains("Email2DBLyncClient")

                ' Any type whose full name contains "UserControls.Views" qualifies, wherever it
                ' sits in the namespace tree.
                Dim SettingsAssemblyTypes = From t In assm.FirstOrDefault().GetTypes()
                                            Where t.FullName.Contains("UserControls.Views")

                UserControls = New Dictionary(Of String, String)

                ' Keys are short type names, so two view types with the same name in different
                ' namespaces make Add throw, leaving the map only partly filled and sending
                ' control to the Catch.
                For Each UserControlType In SettingsAssemblyTypes
                    UserControls.Add(UserControlType.Name, UserControlType.Namespace)
                Next
                WriteToLogFile("Created user control collection.")
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.New", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
            End Try

            ' Subscribing registers this instance for every IHandle interface it implements, so
            ' messages can arrive from here on, even before LoadedAction has created
            ' MainSettingsVm.
            EventAgg = evtAgg
            EventAgg.Subscribe(Me)
            WriteToLogFile("Email2DB Lync Client - window manager set.")

            ' Setup commands
            ShowMainSettingsCommand = New DelegateCommand(AddressOf ExecuteShowMainSettingsCommand, AddressOf CanExecuteShowMainSettingsCommand)
            ' Both commands pair an execute method with a can-execute check that reads current
            ' state each time it is asked.
            ExitAppCommand = New DelegateCommand(AddressOf ExecuteExitAppCommand, AddressOf CanExecuteExitAppCommand)
            WriteToLogFile("Email2DB Lync Client - main commands created.")

            ' Tooltips are created with an empty argument and then shared by reference with every
            ' child view model created later.
            Tooltips = New Tooltips("")

        End Sub
#End Region


        ''' <summary>
        ''' Returns True without showing anything when the dialog view model's CheckCredentials
        ''' already succeeds; otherwise it returns the modal dialog's result, which may be True,
        ''' False or Nothing, and any exception gives False.
        ''' </summary>
        Public Function OpenLoginDialog() As Boolean?
            Try
                WriteToLogFile("Opening login dialog.")
                m_ldvm = New Dialogs.LoginDialog.ViewModels.LoginDialogViewModel(EventAgg)
                m_ldvm.Tooltips = Tooltips
                ' The new dialog view model is assigned to the WithEvents field before
                ' CheckCredentials runs, so a login event raised during the check still updates
                ' Em2DbLoginValid.
                If m_ldvm.CheckCredentials = False Then
                    Return m_WindowManager.ShowDialog(m_ldvm)
                End If
                Return True
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.OpenLoginDialog", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds a user control from a short name: the first map entry whose key contains the name
        ''' supplies the namespace, and the passed name, not the matched key, completes the type
        ''' name; this overload takes the main view model as data context.
        ''' </summary>
        Function Launch(UserControlName As String, DataContext As MainViewModel) As UserControl
            Try
                ' An empty map returns Nothing at once rather than trying reflection.
                If UserControls.Count = 0 Then Return Nothing

                Dim asm = Assembly.GetEntryAssembly()
                ' With no matching key, FirstOrDefault yields an empty pair whose Value is
                ' Nothing, the type name becomes ".Name", CreateInstance returns Nothing and the
                ' DataContext line throws into the Catch, so the caller gets Nothing.
                Dim Namespce As String = (From kvp As KeyValuePair(Of String, String) In UserControls
                                          Where kvp.Key.Contains(UserControlName)).FirstOrDefault.Value
                ' For example, name "Contacts" with namespace
                ' "Email2DBLyncClient.UserControls.Views" creates
                ' "Email2DBLyncClient.UserControls.Views.Contacts" from the entry assembly by its
                ' parameterless constructor.
                Dim ucInst As UserControl = CType(asm.CreateInstance(String.Format("{0}.{1}", Namespce, UserControlName)), UserControl)
                ucInst.DataContext = DataContext
                Return ucInst
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.Launch-MainViewModel", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same lookup as the overload above, but accepts any data context, such as MainSettingsVm
        ''' or ContactsVm; only the error section text differs.
        ''' </summary>
        Function Launch(UserControlName As String, DataContext As Object) As UserControl
            Try
                If UserControls.Count = 0 Then Return Nothing

                Dim asm = Assembly.GetEntryAssembly()
                Dim Namespce As String = (From kvp As KeyValuePair(Of String, String) In UserControls
                                          Where kvp.Key.Contains(UserControlName)).FirstOrDefault.Value
                Dim ucInst As UserControl = CType(asm.CreateInstance(String.Format("{0}.{1}", Namespce, UserControlName)), UserControl)
                ucInst.DataContext = DataContext
                Return ucInst
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.Launch-OwnViewModel", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Startup sequence run when the main view loads: log in to the core, build the settings
        ''' view model, then either connect to Lync at once or show the settings view; every failure
        ''' path shuts the application down.
        ''' </summary>
        Sub LoadedAction()
            Try
                WriteToLogFile("Main view loaded - logging in to Email2DBCore.")
                Dim ldres As Boolean? = OpenLoginDialog()
                ' A Nothing result from a cancelled dialog counts as False in this test, so
                ' closing the dialog shuts the application down.
                If ldres Then
                    ' A True dialog result is not enough; the OnLoginValid event must also have
                    ' reported a valid login.
                    If Em2DbLoginValid Then
                        WriteToLogFile("Logged in to Email2DB Core - creating MainSettings VM.")
                        MainSettingsVm = New MainSettingsViewModel(EventAgg)
                        MainSettingsVm.Tooltips = Tooltips
                        MainSettingsVm.Em2DbLoggedIn = Em2DbLoginValid

                        ' Marks Lync as not yet signed in; MainSettingsVm_PropertyChanged clears
                        ' this after a successful connection.
                        MainSettingsVm.LyncNotLoggedIn = True
                        ' The handler is attached before LyncLoginValid is set below, so a
                        ' PropertyChanged for LyncLoginValid raised by that assignment reaches
                        ' MainSettingsVm_PropertyChanged and starts the connection without showing
                        ' settings.
                        AddHandler MainSettingsVm.PropertyChanged, AddressOf MainSettingsVm_PropertyChanged
                        IsLoaded = True
                        If MainSettingsVm.Settings.SaveLyncPassword Then
                            MainSettingsVm.LyncLoginValid = True
                        Else
                            ' Without a saved password the settings control is shown so the user
                            ' can enter Lync credentials; the connection starts later when
                            ' LyncLoginValid changes.
                            Child = Launch("MainSettings", MainSettingsVm)
                        End If
                    Else
                        'Raise error event
                        Dim erevent As New ErrorLogEvent With {.ErrorMessage = "Email2DB Login Invalid - Application will shutdown.", _
                                                               .ErrorNumber = 0, _
                                                               .ErrorSection = "MainViewModel.LoadedAction", _
                                                               .ExceptionDetail = "No Exception"}
                        RaiseAndLogErrorMsg(erevent)
                        ' The shutdown runs after the error dialog closes, because
                        ' RaiseAndLogErrorMsg shows it modally.
                        My.Application.Shutdown()
                    End If
                Else
                    My.Application.Shutdown()
                End If
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message & " - Application will shutdown.", _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.LoadedAction", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
                My.Application.Shutdown()
            End Try
        End Sub

        ''' <summary>
        ''' Status text is stored on the settings view model; calls from worker threads are
        ''' marshalled with a blocking Dispatcher.Invoke at Background priority, and the text is
        ''' dropped while MainSettingsVm is Nothing.
        ''' </summary>
        Private Sub SetStatusBarText(StatusMessage As String)
            'Return control to UI thread and update status bar text

            If Not MainSettingsVm Is Nothing Then
                If Application.Current.Dispatcher.CheckAccess() Then
                    MainSettingsVm.StatusBarAppStatus = StatusMessage
                Else
                    Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, _
                                                          New System.Action(Sub()
                                                                         MainSettingsVm.StatusBarAppStatus = StatusMessage
                                                                     End Sub))
                End If
            End If
        End Sub


#Region "Events"

        ''' <summary>
        ''' Copies the current settings onto the contacts view model; this mirrors the copy in
        ''' MainSettingsVm_PropertyChanged, so a new setting must be added in both places.
        ''' </summary>
        Private Sub Handle(message As UpdateCurrentSettingsForContactVmEvent) Implements IHandle(Of UpdateCurrentSettingsForContactVmEvent).Handle
            ' Messages with DoUpdate False are ignored, and nothing is copied before the contacts
            ' view model exists.
            If message.DoUpdate = False Then Exit Sub
            If MainSettingsVm.Settings Is Nothing Then Exit Sub
            If ContactsVm Is Nothing Then Exit Sub
            ContactsVm.Monitoring = MainSettingsVm.Settings.EnableMonitoring
            ContactsVm.MessageProcessing = MainSettingsVm.Settings.EnableMessageProcessing
            ContactsVm.Em2DbAccount = MainSettingsVm.Settings.Email2DBAccountId
            ContactsVm.Em2DbTrigger = MainSettingsVm.Settings.Email2DBTriggerId
            ContactsVm.ReportEmailAddress = MainSettingsVm.Settings.ReportEmailAddress
            ContactsVm.GlobalFromEmailAddress = MainSettingsVm.Settings.GlobalFromEmailAddress
            ContactsVm.PollInterval = MainSettingsVm.Settings.PollingInterval
        End Sub

        ''' <summary>
        ''' Shows the settings control again; when a saved password is configured but the stored
        ''' password is empty, the settings view model is given a non-empty password through its
        ''' PasswordChangedCommand.
        ''' </summary>
        Private Sub Handle(message As ShowSettingsViewEvent) Implements IHandle(Of ShowSettingsViewEvent).Handle
            If message.ShowSettings Then
                Child = Launch("MainSettings", MainSettingsVm)
                ' Both conditions are needed: the flag says the password is saved and the empty
                ' string says it is not held in the settings object.
                If MainSettingsVm.Settings.SaveLyncPassword AndAlso (MainSettingsVm.Settings.LyncPassword.Length = 0) Then
                    Dim ph As New PasswordBox
                    ph.Password = "SavedPassword"
                    Dim pw As New PasswordBoxHelper(ph)
                    MainSettingsVm.PasswordChangedCommand.Execute(pw)
                    MainSettingsVm.Settings.LyncPassword = ""
                End If
            End If
        End Sub

        ''' <summary>
        ''' Turns the request into a MinimizeFromViewEvent with Minimize = True for other
        ''' subscribers; publish errors are reported, not rethrown.
        ''' </summary>
        Private Sub Handle(message As MinimizeAndRunEvent) Implements IHandle(Of MinimizeAndRunEvent).Handle
            Try
                Dim minevent As New MinimizeFromViewEvent With {.Minimize = True}
                EventAgg.Publish(minevent)
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.Handle(message As MinimizeAndRunEvent)", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
            End Try
        End Sub

        ''' <summary>
        ''' Status messages from any publisher end up in the settings view model's status bar
        ''' through SetStatusBarText, which handles the thread switch.
        ''' </summary>
        Private Sub Handle(message As StatusTextEvent) Implements IHandle(Of StatusTextEvent).Handle
            Try
                SetStatusBarText(message.StatusText)
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.Handle(message As ErrorLogEvent)", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
            End Try
        End Sub

        ''' <summary>
        ''' Error messages published by other view models are shown and logged here;
        ''' RaiseAndLogErrorMsg does not publish, so handling one cannot loop back into this
        ''' handler.
        ''' </summary>
        Private Sub Handle(message As ErrorLogEvent) Implements IHandle(Of ErrorLogEvent).Handle
            Try
                RaiseAndLogErrorMsg(message)
            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.Handle(message As ErrorLogEvent)", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Each call builds a new connection helper on the shared aggregator; the WithEvents field
        ''' moves the ConnectionFailed handler to the new helper.
        ''' </summary>
        Private Sub GetLyncInstance()
            m_lch = New LyncConnectionHelper(m_EventAgg)
            If m_lch.LocalClient.SignInConfiguration.IsPasswordSaved = True Then
                LyncPasswordSaved = True
            End If
        End Sub

        ''' <summary>
        ''' Returns the signed-in Lync client or Nothing: signs in with the stored domain and
        ''' username and the settings view model's password when the client is not already signed
        ''' in, then polls the client state for up to 120 seconds.
        ''' </summary>
        Private Function DoLyncConnection() As Microsoft.Lync.Model.Client
            ' Timer() counts seconds since midnight, so the start value is kept for the wrap-safe
            ' elapsed-time test in the loop.
            Dim ExitTime = Timer()

            Try
                GetLyncInstance()
                If m_lch.LocalClient Is Nothing Then Return Nothing
                If MainSettingsVm.Settings Is Nothing Then Return Nothing

                ' An already signed-in client is returned straight away without calling Connect or
                ' setting FirstRun.
                If Not m_lch.ClientStatus = Microsoft.Lync.Model.ClientState.SignedIn Then
                    m_lch.Connect(MainSettingsVm.Settings.LyncDomain, _
                                  MainSettingsVm.Settings.LyncUsername, _
                                  MainSettingsVm.LyncPassword, _
                                  MainSettingsVm.Settings.SaveLyncPassword)
                    ' FirstRun is set right after Connect and before waiting for sign-in.
                    m_lch.FirstRun = True
                    Do Until m_lch.ClientStatus = Microsoft.Lync.Model.ClientState.SignedIn

                        ' Adding 86400 before Mod keeps the elapsed time right across midnight: a
                        ' start of 86390 and a current 10 give (10 - 86390 + 86400) Mod 86400 = 20
                        ' seconds; past 120 the loop stops.
                        If (Timer() - ExitTime + 86400) Mod 86400 > 120 Then
                            WriteToLogFile("Lync connection timed out.")
                            Exit Do
                        End If

                    Loop

                    ' The state is read again after the loop because the loop also ends by
                    ' timeout; only a signed-in client is returned.
                    If m_lch.ClientStatus = Microsoft.Lync.Model.ClientState.SignedIn Then
                        SetStatusBarText("Logged in to Microsoft Lync Client.")
                        Return m_lch.LocalClient
                    Else
                        If Application.Current.Dispatcher.CheckAccess() Then
                            Mouse.OverrideCursor = Cursors.Wait
                        Else
                            Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background,
                                                                  New System.Action(Sub()
                                                                                 Mouse.OverrideCursor = Nothing
                                                                             End Sub))
                        End If
                        Return Nothing
                    End If
                Else
                    Return m_lch.LocalClient
                End If

            Catch ex As Microsoft.Lync.Model.ClientNotFoundException
                ' A missing client process ends the application after the message and a log entry;
                ' execution then continues to the final Return Nothing.
                System.Windows.MessageBox.Show("The 'Microsoft Lync Client' is not present or running." & _
                                               vbCrLf & "Please start your 'Microsoft Lync Client'." & _
                                               vbCrLf & vbCrLf & _
                                               "The Email2DB Lync Client application will now close.", _
                                               "Microsoft Lync Client Error", _
                                               Windows.MessageBoxButton.OK, _
                                               Windows.MessageBoxImage.Exclamation)
                WriteToFile(ex.ToString)
                My.Application.Shutdown()
            Catch lex As Microsoft.Lync.Model.LyncClientException
                System.Windows.MessageBox.Show("The 'Microsoft Lync Client' has encoutered an error." & _
                                               vbCrLf & vbCrLf & _
                                               "The Email2DB Lync Client application will now close.", _
                                               "Microsoft Lync Client Error", _
                                               Windows.MessageBoxButton.OK, _
                                               Windows.MessageBoxImage.Exclamation)
                WriteToFile(lex.ToString)
                My.Application.Shutdown()
            Catch clex As System.Runtime.InteropServices.COMException
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = clex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.DoLyncConnection", _
                                                       .ExceptionDetail = clex}
                ' COM failures and other exceptions are shown and logged but do not shut down; the
                ' caller receives Nothing and treats it as failed credentials.
                RaiseAndLogErrorMsg(erevent)
            Catch exm As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = exm.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.DoLyncConnection", _
                                                       .ExceptionDetail = exm}
                RaiseAndLogErrorMsg(erevent)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Shows the error dialog modally first, so the log entry is written only after the user
        ''' closes it; the entry combines a UTC timestamp with the exception text or the plain
        ''' string detail.
        ''' </summary>
        Private Sub RaiseAndLogErrorMsg(ErrLogEvent As ErrorLogEvent)
            Dim eldvm = New Dialogs.ErrorDialog.ViewModels.ErrorDialogViewModel(ErrLogEvent)
            m_WindowManager.ShowDialog(eldvm)
            ' WriteToFile adds its own UTC timestamp in day-first order, so each error line
            ' carries two timestamps in different formats.
            Dim LogString As String = Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss") & " - Exception during runtime: " & GetExceptionDetailsFromObject(ErrLogEvent)
            WriteToFile(LogString)
        End Sub

        ''' <summary>
        ''' Appends one line to the error log under the user's application data folder; logging is
        ''' on unless "-errlogoff" appears among the command-line arguments, matched without regard
        ''' to case.
        ''' </summary>
        Private Sub WriteToFile(errString As String)

            Dim AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient"
            Dim ErrLogPath As String = AppDataPath & "\Email2DBLyncClientErrorLog.log"
            Dim mustWriteToFile As Boolean = True

            'Check for -errlogoff in command line arguments
            Dim args As String() = Environment.GetCommandLineArgs
            ' Index 0 is the program path, so the scan includes it; it only matters if it equals
            ' the switch.
            If args.Length > 0 Then
                For intIdx As Integer = 0 To UBound(args)
                    Select Case args(intIdx).ToLower
                        Case "-errlogoff"
                            mustWriteToFile = False
                    End Select
                Next
            End If

            If mustWriteToFile Then
                Try
                    If Not (System.IO.Directory.Exists(AppDataPath)) Then
                        System.IO.Directory.CreateDirectory(AppDataPath)
                    End If
                    ' An existing file has its attributes reset to Normal, clearing read-only or
                    ' hidden, before it is opened for appending; a missing file is created by the
                    ' StreamWriter branch.
                    If System.IO.File.Exists(ErrLogPath) Then
                        System.IO.File.SetAttributes(ErrLogPath, IO.FileAttributes.Normal)
                        Using objFsAppend As New System.IO.FileStream(ErrLogPath, IO.FileMode.Append, IO.FileAccess.Write)
                            Using objStreamWriterAppend As New System.IO.StreamWriter(objFsAppend)
                                objStreamWriterAppend.WriteLine(Date.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                                objStreamWriterAppend.Flush()
                                objStreamWriterAppend.Close()
                            End Using
                            objFsAppend.Close()
                        End Using
                    Else
                        Using objStreamWriter As New System.IO.StreamWriter(ErrLogPath)
                            objStreamWriter.WriteLine(Date.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                            objStreamWriter.Flush()
                            objStreamWriter.Close()
                        End Using
                    End If
                Catch ex As Exception
                    ' Write failures end in a message box and are not rethrown, so logging never
                    ' breaks the caller.
                    Windows.MessageBox.Show("Unable to add entry to 'Email2DBLyncClientErrorLog.log'", "Write To Error Log Error", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Same writing logic as WriteToFile but for the debug log, which is off by default and
        ''' written only when "-debuglog" is passed.
        ''' </summary>
        Private Sub WriteToLogFile(errString As String)

            Dim AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient"
            Dim ErrLogPath As String = AppDataPath & "\Email2DBLyncClientLog.log"
            Dim mustWriteToFile As Boolean = False

            'Check for -debuglog in command line arguments
            Dim args As String() = Environment.GetCommandLineArgs
            If args.Length > 0 Then
                For intIdx As Integer = 0 To UBound(args)
                    Select Case args(intIdx).ToLower
                        Case "-debuglog"
                            mustWriteToFile = True
                    End Select
                Next
            End If

            If mustWriteToFile Then
                Try
                    If Not (System.IO.Directory.Exists(AppDataPath)) Then
                        System.IO.Directory.CreateDirectory(AppDataPath)
                    End If
                    If System.IO.File.Exists(ErrLogPath) Then
                        System.IO.File.SetAttributes(ErrLogPath, IO.FileAttributes.Normal)
                        Using objFsAppend As New System.IO.FileStream(ErrLogPath, IO.FileMode.Append, IO.FileAccess.Write)
                            Using objStreamWriterAppend As New System.IO.StreamWriter(objFsAppend)
                                objStreamWriterAppend.WriteLine(Date.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                                objStreamWriterAppend.Flush()
                                objStreamWriterAppend.Close()
                            End Using
                            objFsAppend.Close()
                        End Using
                    Else
                        Using objStreamWriter As New System.IO.StreamWriter(ErrLogPath)
                            objStreamWriter.WriteLine(Date.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                            objStreamWriter.Flush()
                            objStreamWriter.Close()
                        End Using
                    End If
                Catch ex As Exception
                    Windows.MessageBox.Show("Unable to add entry to 'Email2DBLyncClientLog.log'", "Write To Log Error", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Turns an ErrorLogEvent's detail into log text: a string detail such as "No Exception" is
        ''' returned unchanged, an Exception gives its full ToString.
        ''' </summary>
        Private Function GetExceptionDetailsFromObject(ExceptionObj As Object) As String
            Try
                If TypeOf ExceptionObj Is ErrorLogEvent Then ExceptionObj = CType(ExceptionObj, ErrorLogEvent).ExceptionDetail
                If TypeOf (ExceptionObj) Is String Then Return CType(ExceptionObj, String)
                ' A detail that is neither a string nor an Exception fails this cast, and a
                ' Nothing detail fails on ToString; either way the Catch returns the text of that
                ' failure instead.
                Dim exc As Exception = CType(ExceptionObj, Exception)
                Return exc.ToString
            Catch ex As Exception
                Return ex.ToString
            End Try
        End Function


        ''' <summary>
        ''' Returns False when the core server is not connected or has no accounts; otherwise it
        ''' pings the web service and returns True, throwing InvalidEm2DbWebService if the ping
        ''' fails.
        ''' </summary>
        Private Function CheckEM2DBWebServiceAccess()
            If Not Email2DB.Core.Server.Connected Then Return False
            If Email2DB.Core.Accounts Is Nothing Then Return False
            If Email2DB.Core.Accounts.Count = 0 Then Return False
            Try
                ' The service file name is appended only when the configured URL does not already
                ' contain it, so either form of URL reaches the same endpoint.
                Dim WS_URL As String = Email2DB.Core.Server.WebServicesURL & _
            IIf(Email2DB.Core.Server.WebServicesURL.Contains("Email2DBws.asmx"), "", "Email2DBws.asmx")
                Dim ws = New Email2DBws.Email2DBWS()
                If ws Is Nothing Then Throw New InvalidEm2DbWebService("Email2DB web service has not been able to connect.")
                ws.Url = WS_URL
                'Check for a valid ping back from the webservice
                Dim wsTestResponse As String = ws.Test(Email2DB.Core.MyLicence.SerialNumberHash)
                ' The reply is lowercased so any reply containing "error", in any case, counts as
                ' a failure.
                wsTestResponse = wsTestResponse.ToLower
                If wsTestResponse.Contains("error") Then
                    Throw New InvalidEm2DbWebService("Email2DB web service is unreachable. Please check that the service is present in IIS.")
                End If
            Catch ex As Exception
                ' This Catch also catches the exceptions thrown inside the Try, so callers always
                ' get this generic message with the original exception as the inner one.
                Throw New InvalidEm2DbWebService("Email2DB web service has encountered and error.", ex)
            End Try
            Return True
        End Function

#Region "MainSettingsVmPropertyChanged"
        ''' <summary>
        ''' Reacts only to LyncLoginValid turning True: connects to Lync, checks the web service,
        ''' builds and configures the contacts view model and starts its processing and monitoring.
        ''' </summary>
        Private Sub MainSettingsVm_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            Try
                If e.PropertyName = "LyncLoginValid" Then
                    If MainSettingsVm.LyncLoginValid Then
                        SetStatusBarText("Logging in to Microsoft Lync Client, Please wait ... ")
                        WriteToLogFile("Login is validated - connecting to Lync Client")

                        ' The wait cursor is set on the UI thread, directly or through the
                        ' dispatcher, before the blocking connection call.
                        If Application.Current.Dispatcher.CheckAccess() Then
                            Mouse.OverrideCursor = Cursors.Wait
                        Else
                            Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background,
                                                                  New System.Action(Sub()
                                                                                 Mouse.OverrideCursor = Cursors.Wait
                                                                             End Sub))
                        End If

                        Dim lc As Microsoft.Lync.Model.Client = DoLyncConnection()
                        SetStatusBarText("Login in to Microsoft Lync Client successful.")
                        If Application.Current.Dispatcher.CheckAccess() Then
                            Mouse.OverrideCursor = Nothing
                        Else
                            Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background,
                                                                  New System.Action(Sub()
                                                                                 Mouse.OverrideCursor = Nothing
                                                                             End Sub))
                        End If
                        ' A Nothing client leads to InvalidLyncCredentials below, whose handler
                        ' resets the cursor and status but keeps the application running so the
                        ' user can try again.
                        If Not lc Is Nothing Then
                            WriteToLogFile("Lync client connected - checking web service")
                            MainSettingsVm.LyncNotLoggedIn = False
                            ' A False result means the core server is disconnected or has no
                            ' accounts; both become the web-service error, which shuts the
                            ' application down.
                            If Not CheckEM2DBWebServiceAccess() Then
                                Throw New InvalidEm2DbWebService("Email2DB Web Service unavilable.")
                            Else
                                WriteToLogFile("Web service present - creating contacts VM.")
                                ContactsVm = New ContactsViewModel(lc, m_EventAgg, Tooltips)

                                If Not ContactsVm Is Nothing Then
                                    WriteToLogFile("Contacts VM present - sending it the settings")
                                    ' Settings must be copied before StartMessageProcessing and
                                    ' StartUserStatusMonitoring, which follow.
                                    ContactsVm.Monitoring = MainSettingsVm.Settings.EnableMonitoring
                                    ContactsVm.MessageProcessing = MainSettingsVm.Settings.EnableMessageProcessing
                                    ContactsVm.Em2DbAccount = MainSettingsVm.Settings.Email2DBAccountId
                                    ContactsVm.Em2DbTrigger = MainSettingsVm.Settings.Email2DBTriggerId
                                    ContactsVm.ReportEmailAddress = MainSettingsVm.Settings.ReportEmailAddress
                                    ContactsVm.GlobalFromEmailAddress = MainSettingsVm.Settings.GlobalFromEmailAddress

                                    ContactsVm.PollInterval = MainSettingsVm.Settings.PollingInterval

                                    ContactsVm.StartMessageProcessing()
                                    ContactsVm.StartUserStatusMonitoring()
                                End If

                                ' With a saved password the contacts view is not shown;
                                ' OkToRunCommand is run once its CanExecute becomes True, polled
                                ' on the current thread.
                                If MainSettingsVm.Settings.SaveLyncPassword Then
                                    While Not ContactsVm.OkToRunCommand.CanExecute(Nothing)
                                        'Busy wait until command can be executed
                                    End While
                                    ContactsVm.OkToRunCommand.Execute(Nothing)
                                Else
                                    ' Without a saved password the contacts control replaces the
                                    ' settings control so the user can confirm before running.
                                    Child = Launch("Contacts", ContactsVm)
                                End If
                            End If
                        Else
                            Throw New InvalidLyncCredentials("Unable to connect to Microsoft Lync Client")
                        End If
                    End If
                End If
            Catch ex As InvalidEm2DbWebService
                System.Windows.MessageBox.Show(ex.Message & _
                                              vbCrLf & "The Email2DB Lync Client application will now close.", _
                                              "Email2DB Web Service Error", _
                                              Windows.MessageBoxButton.OK, _
                                              Windows.MessageBoxImage.Exclamation)
                WriteToFile(ex.ToString)
                ' Web service failures, including the False result above, close the application
                ' after the message and a log entry.
                My.Application.Shutdown()
            Catch liex As InvalidLyncCredentials
                System.Windows.MessageBox.Show(liex.Message & _
                                              vbCrLf & "The Email2DB Lync Client application will now close.", _
                                              "Lync Client Login Error", _
                                              Windows.MessageBoxButton.OK, _
                                              Windows.MessageBoxImage.Exclamation)
                WriteToFile(liex.ToString)
                ' Unlike other failures here, a failed Lync sign-in leaves the application running
                ' with the cursor restored.
                SetStatusBarText("Login in to Microsoft Lync Client failed.")
                If Application.Current.Dispatcher.CheckAccess() Then
                    Mouse.OverrideCursor = Nothing
                Else
                    Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background,
                                                          New System.Action(Sub()
                                                                         Mouse.OverrideCursor = Nothing
                                                                     End Sub))
                End If

            Catch ex As Exception
                'Raise error event
                Dim erevent As New ErrorLogEvent With {.ErrorMessage = ex.Message, _
                                                       .ErrorNumber = 0, _
                                                       .ErrorSection = "MainViewModel.MainSettingsVm_PropertyChanged", _
                                                       .ExceptionDetail = ex}
                RaiseAndLogErrorMsg(erevent)
            End Try
        End Sub
#End Region

#Region "m_lch_ConnectionFailed"
        ''' <summary>
        ''' Converts the helper's failure arguments into an ErrorLogEvent so connection failures get
        ''' the same dialog and log entry as other errors.
        ''' </summary>
        Private Sub m_lch_ConnectionFailed(Sender As Object, e As ConnectionFailedEventArgs) Handles m_lch.ConnectionFailed
            Dim erevent As New ErrorLogEvent With {.ErrorMessage = e.ErrorMessage, _
                                                   .ErrorNumber = 0, _
                                                   .ErrorSection = "MainViewModel.LyncConnectionHelper_ConnectionFailedEvent", _
                                                   .ExceptionDetail = e.ErrorException}
            RaiseAndLogErrorMsg(erevent)
        End Sub
#End Region

#Region "m_ldvm_OnLoginValid"
        ''' <summary>
        ''' Stores the login dialog's verdict; LoadedAction relies on it being set before
        ''' OpenLoginDialog returns.
        ''' </summary>
        Private Sub m_ldvm_OnLoginValid(IsValid As Boolean) Handles m_ldvm.OnLoginValid
            Em2DbLoginValid = IsValid
        End Sub

#End Region

    End Class

End Namespace
