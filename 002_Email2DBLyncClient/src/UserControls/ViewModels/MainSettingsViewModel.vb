' Backs a settings screen for the Lync client side of Email2DB. It reads and writes the user's
' settings through the Visual Basic GetSetting/SaveSetting store, lists the Email2DB accounts with
' their triggers, and holds the Lync username, domain and password. The constructor loads the
' stored settings, builds account models from Core.Accounts, and restores the saved account and
' trigger by ID. When a password was saved, it also runs the password command so Save can become
' available. The UI drives two RelayCommands: PasswordChangedCommand decides whether the Lync
' parameters are complete, and SaveSettingsCommand runs GatherPassword, which checks the password
' and then calls SaveSettings. Exceptions are caught and published as ErrorLogEvent messages
' through the event aggregator rather than rethrown.
Imports Caliburn.Micro
Imports System.ComponentModel
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Extensibility
Imports Email2DBCore.Email2DB
Imports Email2DBLyncClient.Helpers
Imports Email2DBLyncClient.Interfaces
Imports System.Windows.Input
Imports System.Windows.Controls


Namespace UserControls.ViewModels
    ''' <summary>
    ''' View model whose bindable properties raise PropertyChanged through OnPropertyChanged, which
    ''' also flips the shared m_HasChanges flag that SaveSettings checks before writing anything.
    ''' </summary>
    Public Class MainSettingsViewModel
        Implements INotifyPropertyChanged, IDisposable

#Region "Private Fields"
        ''' <summary>
        ''' Set directly by OnPropertyChanged whenever another property notifies, so it is already
        ''' True once the constructor assigns Settings.
        ''' </summary>
        Private m_HasChanges As Boolean
        Private m_Em2DbLoggedIn As Boolean
        Private m_StatusBarAppStatus As String
        Private m_Settings As Models.Settings
        Private m_Tooltips As Models.Tooltips
        Private m_LyncPassword As String
        Private m_LyncLoginValid As Boolean
        Private m_LyncNotLoggedIn As Boolean
        Private m_SaveButtonCaption As String
        ''' <summary>
        ''' True only after ExecutePasswordChangedCommand has seen a non-empty password, username
        ''' and domain plus non-null account and trigger IDs; CanExecuteSaveSettingsCommand requires
        ''' it.
        ''' </summary>
        Private m_LyncMainParamsChanged As Boolean
        Private m_Em2DbAccounts As ObjectModel.ObservableCollection(Of Models.Account)
        Private m_Em2DbAccount As Models.Account
        Private m_Em2DbTriggers As ObjectModel.ObservableCollection(Of Models.Trigger)
        Private m_Em2DbTrigger As Models.Trigger
        ''' <summary>
        ''' Shared aggregator used both to receive messages (the constructor subscribes this
        ''' instance) and to publish error, update and minimise events.
        ''' </summary>
        Private m_EventAgg As IEventAggregator
        ''' <summary>
        ''' Used by LoadSettings to decrypt the stored password with the stored username as the
        ''' second argument; SaveSettings encrypts with the same pairing.
        ''' </summary>
        Dim HH As New HashHelper()
        Private m_SaveSettingsCommand As ICommand
        Private m_PasswordChangedCommand As ICommand
        Private m_UsernameChangedCommand As ICommand
#End Region

#Region "Public Properties"

        Public Property StatusBarAppStatus As String
            Get
                Return m_StatusBarAppStatus
            End Get
            Set(value As String)
                m_StatusBarAppStatus = value
                OnPropertyChanged("StatusBarAppStatus")
            End Set
        End Property

        ''' <summary>
        ''' Stores the value without raising PropertyChanged; SaveSettings and GatherPassword read
        ''' it together with LyncNotLoggedIn to decide whether both sides are signed in.
        ''' </summary>
        Public Property Em2DbLoggedIn As Boolean
            Get
                Return m_Em2DbLoggedIn
            End Get
            Set(value As Boolean)
                m_Em2DbLoggedIn = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the password typed or restored for this session; SaveSettings encrypts this value,
        ''' not Settings.LyncPassword. No change notification is raised.
        ''' </summary>
        Public Property LyncPassword As String
            Get
                Return m_LyncPassword
            End Get
            Set(ByVal value As String)

                If value = m_LyncPassword Then
                    Return
                End If

                m_LyncPassword = value
            End Set
        End Property

        Public Property LyncLoginValid As Boolean
            Get
                Return m_LyncLoginValid
            End Get
            Set(ByVal value As Boolean)
                If value = m_LyncLoginValid Then
                    Return
                End If

                m_LyncLoginValid = value
                OnPropertyChanged("LyncLoginValid")
            End Set
        End Property

        ''' <summary>
        ''' Starts as True in the constructor; only when it is False and Em2DbLoggedIn is True do
        ''' SaveSettings publish the contact update and GatherPassword take its save-and-minimise
        ''' path.
        ''' </summary>
        Public Property LyncNotLoggedIn As Boolean
            Get
                Return m_LyncNotLoggedIn
            End Get
            Set(ByVal value As Boolean)
                If value = m_LyncNotLoggedIn Then
                    Return
                End If

                m_LyncNotLoggedIn = value
            End Set
        End Property

        Public Property SaveButtonCaption As String
            Get
                Return m_SaveButtonCaption
            End Get
            Set(ByVal value As String)

                If value = m_SaveButtonCaption Then
                    Return
                End If

                m_SaveButtonCaption = value
            End Set
        End Property

        Public Property LyncMainParamsChanged As Boolean
            Get
                Return m_LyncMainParamsChanged
            End Get
            Set(ByVal value As Boolean)
                If value = m_LyncMainParamsChanged Then
                    Return
                End If

                m_LyncMainParamsChanged = value
                OnPropertyChanged("LyncMainParamsChanged")
            End Set
        End Property

        Public Property Tooltips As Models.Tooltips
            Get
                Return m_Tooltips
            End Get
            Set(ByVal value As Models.Tooltips)

                ' When a value is already held, the model's Equals decides whether to replace it
                ' and notify; the first assignment, including Nothing, always notifies.
                If Not m_Tooltips Is Nothing Then
                    If Not m_Tooltips.Equals(value) Then
                        m_Tooltips = value
                        OnPropertyChanged("Tooltips")
                    End If
                Else
                    m_Tooltips = value
                    OnPropertyChanged("Tooltips")
                End If
            End Set
        End Property

        Public Property Settings As Models.Settings
            Get
                Return m_Settings
            End Get
            Set(ByVal value As Models.Settings)

                If Not m_Settings Is Nothing Then
                    If Not m_Settings.Equals(value) Then
                        m_Settings = value
                        OnPropertyChanged("Settings")
                    End If
                Else
                    m_Settings = value
                    OnPropertyChanged("Settings")
                End If
            End Set
        End Property

        ''' <summary>
        ''' For ObservableCollection, Equals is reference equality, so assigning a new collection
        ''' always notifies even when the items match.
        ''' </summary>
        Public Property Em2DbAccounts As ObjectModel.ObservableCollection(Of Models.Account)
            Get
                Return m_Em2DbAccounts
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of Models.Account))
                If Not m_Em2DbAccounts Is Nothing Then
                    If Not m_Em2DbAccounts.Equals(value) Then
                        m_Em2DbAccounts = value
                        OnPropertyChanged("Em2DbAccounts")
                    End If
                Else
                    m_Em2DbAccounts = value
                    OnPropertyChanged("Em2DbAccounts")
                End If
            End Set
        End Property

        Public Property SelectedEm2DbAccount As Models.Account
            Get
                Return m_Em2DbAccount
            End Get
            Set(ByVal value As Models.Account)
                If Not m_Em2DbAccount Is Nothing Then
                    If Not m_Em2DbAccount.Equals(value) Then
                        m_Em2DbAccount = value
                        OnPropertyChanged("SelectedEm2DbAccount")
                    End If
                Else
                    m_Em2DbAccount = value
                    OnPropertyChanged("SelectedEm2DbAccount")
                End If
            End Set
        End Property

        Public Property Em2DbTriggers As ObjectModel.ObservableCollection(Of Models.Trigger)
            Get
                Return m_Em2DbTriggers
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of Models.Trigger))
                If Not m_Em2DbTriggers Is Nothing Then
                    If Not m_Em2DbTriggers.Equals(value) Then
                        m_Em2DbTriggers = value
                        OnPropertyChanged("Em2DbTriggers")
                    End If
                Else
                    m_Em2DbTriggers = value
                    OnPropertyChanged("Em2DbTriggers")
                End If
            End Set
        End Property

        Public Property SelectedEm2DbTrigger As Models.Trigger
            Get
                Return m_Em2DbTrigger
            End Get
            Set(ByVal value As Models.Trigger)
                If Not m_Em2DbTrigger Is Nothing Then
                    If Not m_Em2DbTrigger.Equals(value) Then
                        m_Em2DbTrigger = value
                        OnPropertyChanged("SelectedEm2DbTrigger")
                    End If
                Else
                    m_Em2DbTrigger = value
                    OnPropertyChanged("SelectedEm2DbTrigger")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other notifying properties, raising its own event does not feed back into
        ''' m_HasChanges, because OnPropertyChanged skips that name.
        ''' </summary>
        Public Property HasChanges As Boolean
            Get
                Return m_HasChanges
            End Get
            Set(ByVal value As Boolean)
                If value = m_HasChanges Then
                    Return
                End If

                m_HasChanges = value
                OnPropertyChanged("HasChanges")
            End Set
        End Property

        Public Property SaveSettingsCommand As ICommand
            Get
                Return m_SaveSettingsCommand
            End Get
            Set(ByVal value As ICommand)
                m_SaveSettingsCommand = value
            End Set
        End Property

        ''' <summary>
        ''' Save is possible only when Settings exists, the Settings model reports its own
        ''' HasChanges, and LyncMainParamsChanged is True. The view model's HasChanges is not
        ''' consulted here.
        ''' </summary>
        Private Function CanExecuteSaveSettingsCommand() As Boolean

            If Settings Is Nothing Then
                Return False
            End If

            If Settings.HasChanges Then
                If LyncMainParamsChanged = False Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        Public Property PasswordChangedCommand As ICommand
            Get
                Return m_PasswordChangedCommand
            End Get
            Set(ByVal value As ICommand)
                m_PasswordChangedCommand = value
            End Set
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' The password command is always executable, so every password edit re-evaluates
        ''' LyncMainParamsChanged.
        ''' </summary>
        Private Function CanExecutePasswordChangedCommand() As Boolean

            Return True


        End Function

        ''' <summary>
        ''' Resets the flag first, so any incomplete input disables Save until a later call finds
        ''' everything filled in.
        ''' </summary>
        Private Sub ExecutePasswordChangedCommand(ByVal Password As IWrappedParameter(Of String))

            LyncMainParamsChanged = False

            ' And evaluates every operand, so Settings must be non-null here; the account and
            ' trigger IDs only need to be non-null, while the password, username and domain must
            ' also be non-empty.
            If Not Password Is Nothing And _
                Not Settings.LyncUsername Is Nothing And _
                Not Settings.LyncDomain Is Nothing And _
                Not Settings.Email2DBAccountId Is Nothing And _
                Not Settings.Email2DBTriggerId Is Nothing Then

                If Not Password.Value Is Nothing Then
                    If Password.Value.Length > 0 And _
                        Settings.LyncUsername.Length > 0 And _
                        Settings.LyncDomain.Length > 0 Then
                        LyncMainParamsChanged = True
                    End If
                End If
            End If

        End Sub


        ''' <summary>
        ''' Builds a Settings model from the registry-backed store, substituting defaults for
        ''' missing keys, and returns Nothing after publishing an ErrorLogEvent if any step throws.
        ''' </summary>
        Private Function LoadSettings() As Models.Settings
            Dim objSettings As New Models.Settings

            Try

                ' The stored strings such as "False" and "5" are assigned to the model's
                ' properties by implicit conversion, so an unconvertible stored value raises an
                ' exception and makes this method return Nothing.
                objSettings.SaveLyncPassword = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "SaveLyncPassword", "False")
                objSettings.LyncDomain = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncDomain", "")
                objSettings.LyncUsername = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncUsername", "")
                ' The stored password is passed to Decrypt together with the stored username, so a
                ' username changed outside SaveSettings will not match the pairing used when the
                ' password was encrypted.
                objSettings.LyncPassword = HH.Decrypt(GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncPassword", ""), objSettings.LyncUsername)
                objSettings.Email2DBAccountId = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "Email2DBAccountId", "")
                objSettings.Email2DBTriggerId = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "Email2DBTriggerId", "")
                objSettings.PollingInterval = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "PollingInterval", "5")
                ' When all five identity values are empty, nothing has been saved yet, so the two
                ' address fields receive hint text; SaveSettings maps those exact texts back to
                ' empty strings.
                If objSettings.LyncDomain.Length = 0 And _
                    objSettings.LyncUsername.Length = 0 And _
                    objSettings.LyncPassword.Length = 0 And _
                    objSettings.Email2DBAccountId.Length = 0 And _
                    objSettings.Email2DBTriggerId.Length = 0 Then
                    objSettings.ReportEmailAddress = "(Leave blank to use your email address)"
                    objSettings.GlobalFromEmailAddress = "(Leave blank to use contact email addresses)"
                Else
                    objSettings.ReportEmailAddress = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "ReportEmailAddress", "")
                    objSettings.GlobalFromEmailAddress = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "GlobalFromEmailAddress", "")
                End If

                objSettings.EnableMonitoring = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "EnableMonitoring", "False")
                objSettings.EnableMessageProcessing = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "EnableMessageProcessing", "False")

            Catch ex As Exception
                Dim ELE As New ErrorLogEvent
                ELE.ErrorMessage = "Loading of main settings failed due to an Exception"
                ELE.ErrorNumber = 0
                ELE.ErrorSection = "MainSettingsViewModel.LoadSettings"
                ELE.ExceptionDetail = ex
                m_EventAgg.Publish(ELE)
                Return Nothing
            End Try

            Return objSettings

        End Function

        ''' <summary>
        ''' Writes every setting only when HasChanges is set, and returns True both after writing
        ''' and when there was nothing to write; it returns False only if an exception was
        ''' published.
        ''' </summary>
        Private Function SaveSettings() As Boolean

            Dim objHashHelper As New HashHelper()

            Dim objSettings As New Models.Settings

            Try

                ' The currently selected account and trigger override the IDs in Settings, so the
                ' list selections are what gets persisted.
                If HasChanges Then
                    If Not SelectedEm2DbAccount Is Nothing Then
                        Settings.Email2DBAccountId = SelectedEm2DbAccount.ID
                    End If
                    If Not SelectedEm2DbTrigger Is Nothing Then
                        Settings.Email2DBTriggerId = SelectedEm2DbTrigger.ID
                    End If
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncDomain", Settings.LyncDomain)
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncUsername", Settings.LyncUsername)
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "SaveLyncPassword", Settings.SaveLyncPassword.ToString)
                    ' With SaveLyncPassword off, the stored password is overwritten with an empty
                    ' string rather than left behind.
                    If Settings.SaveLyncPassword = True Then
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncPassword", objHashHelper.Encrypt(LyncPassword, Settings.LyncUsername))
                    Else
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncPassword", "")
                    End If
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "Email2DBAccountId", Settings.Email2DBAccountId)
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "Email2DBTriggerId", Settings.Email2DBTriggerId)
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "PollingInterval", Settings.PollingInterval.ToString)

                    ' The hint texts written by LoadSettings on first run must not be saved as
                    ' real addresses, so exact matches are stored as empty strings.
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "ReportEmailAddress", If(Settings.ReportEmailAddress = "(Leave blank to use your email address)", "", Settings.ReportEmailAddress))
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "GlobalFromEmailAddress", If(Settings.GlobalFromEmailAddress = "(Leave blank to use contact email addresses)", "", Settings.GlobalFromEmailAddress))
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "EnableMonitoring", Settings.EnableMonitoring.ToString)
                    SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "EnableMessageProcessing", Settings.EnableMessageProcessing.ToString)

                    ' Other views are told to refresh their copy of the settings only when both
                    ' the Lync and the Email2DB sides count as signed in.
                    If Not LyncNotLoggedIn And Em2DbLoggedIn Then
                        Dim objUpdateContactVM As New UpdateCurrentSettingsForContactVmEvent
                        objUpdateContactVM.DoUpdate = True
                        m_EventAgg.Publish(objUpdateContactVM)
                    End If

                End If

                ' Assigning the function name sets the return value; execution continues past End
                ' Try to return True.
                SaveSettings = True

            Catch ex As Exception
                Dim ELE As New ErrorLogEvent
                ELE.ErrorMessage = "Saving of main settings failed due to an Exception"
                ELE.ErrorNumber = 0
                ELE.ErrorSection = "MainSettingsViewModel.SaveSettings"
                ELE.ExceptionDetail = ex
                m_EventAgg.Publish(ELE)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Rebuilds Em2DbTriggers from the selected account's triggers, copying Enabled, ID and
        ''' TriggerName into new objects, so selection must later be matched by ID rather than by
        ''' reference.
        ''' </summary>
        Private Sub LoadTriggersCollection()

            Dim Em2DbTrigger As Models.Trigger

            Try

                ' Replacing the collection raises Em2DbTriggers change notification even when the
                ' account has no triggers, leaving an empty list.
                Em2DbTriggers = New ObjectModel.ObservableCollection(Of Models.Trigger)


                ' With no selected account this throws; the catch below publishes the error,
                ' leaving the new, empty collection in place.
                For Each objTrigger As Models.Trigger In SelectedEm2DbAccount.Triggers

                    Em2DbTrigger = New Models.Trigger
                    Em2DbTrigger.Enabled = objTrigger.Enabled
                    Em2DbTrigger.ID = objTrigger.ID
                    Em2DbTrigger.TriggerName = objTrigger.TriggerName

                    Em2DbTriggers.Add(Em2DbTrigger)

                Next
            Catch ex As Exception
                Dim ELE As New ErrorLogEvent
                ELE.ErrorMessage = "Loading of Email2DB triggers for the selected account failed due to an Exception"
                ELE.ErrorNumber = 0
                ELE.ErrorSection = "MainSettingsViewModel.LoadTriggersCollection"
                ELE.ExceptionDetail = ex
                m_EventAgg.Publish(ELE)
            End Try

        End Sub

        ''' <summary>
        ''' Returns True when the password is accepted, False on mismatch or on any exception. With
        ''' SaveLyncPassword off, any password, including an empty one, is accepted.
        ''' </summary>
        Private Function CheckLogin(Password As String) As Boolean

            Dim objHashHelper As New HashHelper()

            Try
                If Settings Is Nothing Then Return False

                ' The password is kept in LyncPassword before validation, so SaveSettings can
                ' encrypt it even if this check later fails.
                LyncPassword = Password

                If Settings.SaveLyncPassword = True Then
                    ' With no stored password yet, the given one is copied into Settings and
                    ' then compared with itself, so it passes. It is persisted only if
                    ' SaveSettings runs afterwards.
                    If Settings.LyncPassword.Length = 0 Then Settings.LyncPassword = Password
                    ' Exit Try skips the Return True and falls through to the final Return False.
                    If Not Password = Settings.LyncPassword Then Exit Try
                End If

                Return True

            Catch Ex As Microsoft.Lync.Model.ClientNotFoundException

                Dim Ej As New ErrorLogEvent
                Ej.ErrorMessage = "Login check for the selected account failed due to a ClientNotFoundException"
                Ej.ErrorNumber = 0
                Ej.ErrorSection = "MainSettingsViewModel.CheckLogin"
                Ej.ExceptionDetail = Ex
                m_EventAgg.Publish(Ej)

                Return False

            Catch Ex As Microsoft.Lync.Model.NotStartedByUserException

                Dim ElE As New ErrorLogEvent
                ElE.ErrorMessage = "Login check for the selected account failed due to a NotStartedByUserException"
                ElE.ErrorNumber = 0
                ElE.ErrorSection = "MainSettingsViewModel.CheckLogin"
                ElE.ExceptionDetail = Ex
                m_EventAgg.Publish(ElE)

                Return False

            Catch Ex As Exception

                Dim Elg As New ErrorLogEvent
                Elg.ErrorMessage = "Login check for the selected account failed due to an Exception"
                Elg.ErrorNumber = 0
                Elg.ErrorSection = "MainSettingsViewModel.CheckLogin"
                Elg.ExceptionDetail = Ex
                m_EventAgg.Publish(Elg)

                Return False

            End Try

            Return False

        End Function

        ''' <summary>
        ''' Execute handler of SaveSettingsCommand; the wrapped parameter carries the password from
        ''' the view.
        ''' </summary>
        Private Sub GatherPassword(Password As IWrappedParameter(Of String))
            Try

                Dim objHashHelper As New HashHelper
                Dim LyncUsername As String = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncUsername", "")

                ' When both sides already count as signed in, the password is not checked again:
                ' settings are saved and the view is asked to minimise.
                If Not LyncNotLoggedIn And Em2DbLoggedIn Then
                    SaveSettings()
                    Dim objMinimiseFromViewEvent As New MinimizeFromViewEvent
                    objMinimiseFromViewEvent.Minimize = True

                    m_EventAgg.Publish(objMinimiseFromViewEvent)

                    Exit Sub

                End If
                ' A missing password value ends the command silently; an empty one is still
                ' checked when a saved password is in use.
                If Password.Value Is Nothing Then Exit Sub
                If Password.Value.Length = 0 AndAlso Settings.SaveLyncPassword = False Then Exit Sub

                ' Settings are saved only after a successful check; LyncLoginValid reports the
                ' outcome to the view, raising a notification only when the value changes.
                If CheckLogin(Password.Value) = True Then
                    Call SaveSettings()
                    LyncLoginValid = True
                Else
                    LyncLoginValid = False
                End If

            Catch ex As Exception
                Dim ELE As New ErrorLogEvent
                ELE.ErrorMessage = "Password callback result failed due to an Exception"
                ELE.ErrorNumber = 0
                ELE.ErrorSection = "MainSettingsViewModel.GatherPassword"
                ELE.ExceptionDetail = ex
                m_EventAgg.Publish(ELE)
            End Try
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Called when the account selection changes. LoadTriggersCollection handles its own
        ''' exceptions, so this catch only sees errors raised outside that method.
        ''' </summary>
        Public Sub AccountChangedAction()

            Try
                Call LoadTriggersCollection()
            Catch ex As Exception
                Dim ELE As New ErrorLogEvent
                ELE.ErrorMessage = "Loading of Email2DB Account Triggers failed due to an Exception"
                ELE.ErrorNumber = 0
                ELE.ErrorSection = "MainSettingsViewModel.AccountChangedAction"
                ELE.ExceptionDetail = ex
                m_EventAgg.Publish(ELE)
            End Try

        End Sub

        ''' <summary>
        ''' Order matters: commands and Settings must exist before account selection runs
        ''' LoadTriggersCollection, and before the saved-password step executes
        ''' PasswordChangedCommand.
        ''' </summary>
        Public Sub New(ByVal eventAgg As Caliburn.Micro.IEventAggregator)
            Dim objHashHelper As New HashHelper()

            m_EventAgg = eventAgg
            ' Subscribing registers this instance with the aggregator so it can receive published
            ' messages.
            m_EventAgg.Subscribe(Me)

            ' Both commands take an IWrappedParameter(Of String); the password command
            ' re-evaluates LyncMainParamsChanged, and the save command runs GatherPassword guarded
            ' by CanExecuteSaveSettingsCommand.
            PasswordChangedCommand = New RelayCommand(Of IWrappedParameter(Of String))(AddressOf ExecutePasswordChangedCommand, AddressOf CanExecutePasswordChangedCommand)
            SaveSettingsCommand = New RelayCommand(Of IWrappedParameter(Of String))(AddressOf GatherPassword, AddressOf CanExecuteSaveSettingsCommand)

            ' LyncLoginValid already defaults to False, so its setter returns early;
            ' SaveButtonCaption and LyncNotLoggedIn are stored without notification.
            SaveButtonCaption = "Save"
            LyncNotLoggedIn = True
            LyncLoginValid = False

            ' The assignment goes through the Settings setter, which notifies and so sets
            ' m_HasChanges to True whether or not loading succeeded.
            Settings = LoadSettings()

            ' Everything after this point dereferences Settings, so construction stops here when
            ' loading failed.
            If Settings Is Nothing Then Exit Sub
            Try
                'get accounts
                If Core.Server.Connected = False Then Throw New Exception("Email2DB is not logged in")
                ' An unconnected server is turned into an exception so the catch below logs it and
                ' account loading is skipped, while the saved-password step after the Try still
                ' runs.
                Core.Server.GetAll()

                Dim objEm2DbAcc As Models.Account

                Em2DbAccounts = New ObjectModel.ObservableCollection(Of Models.Account)

                ' Each library account becomes an Account model with its own trigger list; the
                ' models are copies, so later edits here do not touch Core.Accounts.
                For Each objAcc As Email2DBCore.Email2DB.clsAccount In Core.Accounts
                    objEm2DbAcc = New Models.Account()
                    objEm2DbAcc.AccountName = objAcc.Name
                    ' Enabled is converted with CInt, so a Boolean True becomes -1 in the model
                    ' under Visual Basic conversion rules.
                    objEm2DbAcc.Enabled = CInt(objAcc.Enabled)
                    objEm2DbAcc.ID = objAcc.AccountID
                    objEm2DbAcc.OrganisationID = objAcc.OrganizationID


                    objEm2DbAcc.Triggers = New List(Of Models.Trigger)

                    ' Triggers are copied only when GetAccountTriggers reports success; otherwise
                    ' the account keeps an empty trigger list.
                    If Core.Server.GetAccountTriggers(objAcc) Then
                        Dim objEm2DbTrigger As Models.Trigger

                        For Each objTrigger As Email2DBCore.Email2DB.clsAccountTrigger In objAcc.Triggers
                            objEm2DbTrigger = New Models.Trigger()
                            objEm2DbTrigger.Enabled = CInt(objTrigger.Enabled)
                            objEm2DbTrigger.ID = objTrigger.TriggerID
                            objEm2DbTrigger.TriggerName = objTrigger.Name
                            objEm2DbAcc.Triggers.Add(objEm2DbTrigger)
                        Next

                    End If

                    Em2DbAccounts.Add(objEm2DbAcc)

                Next

                ' Selection is restored only when both stored IDs are present; FirstOrDefault
                ' yields Nothing for an ID that no longer exists, and the setters accept Nothing.
                If Not Settings.Email2DBAccountId Is Nothing And Not Settings.Email2DBTriggerId Is Nothing Then
                    If Not Settings.Email2DBAccountId Is String.Empty And Not Settings.Email2DBTriggerId Is String.Empty Then
                        ' The trigger list is rebuilt from the found account before the stored
                        ' trigger ID is looked up, because that lookup searches Em2DbTriggers.
                        SelectedEm2DbAccount = Em2DbAccounts.FirstOrDefault(Function(f) f.ID = Settings.Email2DBAccountId)
                        If Not SelectedEm2DbAccount Is Nothing Then
                            Call LoadTriggersCollection()
                            If Not Em2DbTriggers Is Nothing Then
                                SelectedEm2DbTrigger = Em2DbTriggers.FirstOrDefault(Function(f) f.ID = Settings.Email2DBTriggerId)
                            End If
                        End If

                    End If
                End If

            Catch ex As Exception
                Dim ELE As New ErrorLogEvent
                ELE.ErrorMessage = "Initialization of MainSettingsViewModel object failed due to an Exception"
                ELE.ErrorNumber = 0
                ELE.ErrorSection = "MainSettingsViewModel.New"
                ELE.ExceptionDetail = ex
                m_EventAgg.Publish(ELE)
            End Try


            ' Settings is non-null here because of the earlier exit. A saved, non-empty password
            ' lets Save become available without the user typing it again.
            If Settings.SaveLyncPassword = True Then

                If Settings.LyncPassword.Length = 0 Then Exit Sub

                ' The box gets non-empty text so the length test in ExecutePasswordChangedCommand
                ' passes, which sets LyncMainParamsChanged when username, domain and IDs are also
                ' present.
                Dim Pass As New PasswordBox

                Pass.Password = "SavedPassword"

                Dim PH As New PasswordBoxHelper(Pass)

                PasswordChangedCommand.Execute(PH)
                ' The decrypted password moves into LyncPassword, which SaveSettings encrypts on
                ' the next save.
                LyncPassword = Settings.LyncPassword

                ' Emptying Settings.LyncPassword means the next CheckLogin with SaveLyncPassword
                ' on takes the branch that copies the given password in and accepts it.
                Settings.LyncPassword = ""

            End If

        End Sub

#End Region

#Region "Protected Methods"

        ''' <summary>
        ''' Names unknown to TypeDescriptor are dropped without raising the event and without
        ''' marking changes.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)

            If VerifyPropertyName(propertyName) Then

                ' Any other notifying property marks the view model as changed; the backing field
                ' is set directly, so no HasChanges notification follows from this.
                If Not propertyName = "HasChanges" Then
                    m_HasChanges = True
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End Sub

        ''' <summary>
        ''' Looks the name up among this instance's component properties; for example "Settings" is
        ''' found and returns True, while a misspelt name returns False.
        ''' </summary>
        Public Function VerifyPropertyName(ByVal propertyName As String) As Boolean

            If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then

                Dim msg As String = "Invalid property name: " & propertyName

                Return False
            End If

            Return True

        End Function

#End Region

#Region "IDisposable Support"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' No resources are held, so disposing only records the flag; repeated calls are
            ' harmless.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Place here Dispose logic for managed resources.
                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.

            Dispose(True)

            ' Suppressing finalisation has no effect beyond the flag, since the class declares no
            ' finaliser.
            GC.SuppressFinalize(Me)

        End Sub

#End Region

    End Class

End Namespace
