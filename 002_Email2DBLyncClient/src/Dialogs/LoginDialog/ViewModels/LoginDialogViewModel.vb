' Backs the login dialog. It restores the last user, the server list, the save-password flag and
' the encrypted password from Visual Basic's per-application settings, and exposes them as
' notifying properties. The view executes ConnectCommand, whose can-execute test is
' IsValidPassword and whose action GatherPassword calls CheckLogin against Email2DB.Core.
' CheckCredentials tries the same login with the stored password when saving is enabled. A
' successful login writes the settings back through SaveEm2DbSettings and the LastPassword key,
' and outcomes are reported through LoginValid, the OnLoginValid event, or an ErrorLogEvent
' published on the event aggregator.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.Composition
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Caliburn.Micro
Imports Email2DBCore
Imports Email2DBCore.Email2DB
Imports Email2DBLyncClient.Enums
Imports Email2DBLyncClient.Helpers
Imports Email2DBLyncClient.Interfaces
Imports Email2DBLyncClient.Models
Imports Email2DBLyncClient.ResX
Imports Email2DBLyncClient.Views
Imports Email2DBLyncClient.Views.UserControls
Imports Microsoft.Lync.Model
Imports System.Web.Services.Protocols


Namespace Dialogs.LoginDialog.ViewModels
Public Class LoginDialogViewModel
    Inherits PropertyChangedBase

#Region "Fields"

    Private m_HasChanges As Boolean
    Private m_Tooltips As Tooltips
    Private m_Servers As ObservableCollection(Of String)
    ''' <summary>
    ''' Stays -1 unless LoadServers finds the stored LastServer among the RemoteServers entries.
    ''' </summary>
    Private m_DefaultServerIndex As Integer = -1
    Private m_DefaultServer As String
    Private m_SelectedServer As String
    Private m_EM2DBUserName As String
    Private m_EM2DBPassword As String



    Private m_LoginValid As Boolean
    Private m_SavePassword As Boolean

    Private m_View As LoginDialogView
    Private m_EventAgg As IEventAggregator

    Private HH As New HashHelper

#End Region

#Region "Proteries"


    ''' <summary>
    ''' Holds the password restored from settings in the constructor; CheckCredentials logs in with
    ''' it, whereas the Connect path uses the password passed to the command.
    ''' </summary>
    Private Property EM2DBPassword As String
        Get
            Return m_EM2DBPassword
        End Get
        Set(value As String)
            m_EM2DBPassword = value
            NotifyOfPropertyChange(Function() EM2DBPassword)
        End Set
    End Property

    Public Property HasChanges() As Boolean
        Get
            Return m_HasChanges
        End Get
        Set(value As Boolean)
            m_HasChanges = value
            NotifyOfPropertyChange(Function() HasChanges)
        End Set
    End Property

    Public Property Tooltips As Tooltips
        Get
            Return m_Tooltips
        End Get
        Set(value As Tooltips)
            ' Stores only a differing value and, unlike the other properties here, raises no
            ' change notification.
            If m_Tooltips IsNot Nothing Then
                If Not m_Tooltips.Equals(value) Then
                    m_Tooltips = value
                End If
            Else
                m_Tooltips = value
            End If
        End Set
    End Property

    Public Property Servers As ObservableCollection(Of String)
        Get
            Return m_Servers
        End Get
        Set(value As ObservableCollection(Of String))
            ' The value must not be Nothing because Equals is called on it; ObservableCollection
            ' keeps Object's reference equality, so any new instance is stored and notified even
            ' if its items match.
            If Not value.Equals(m_Servers) Then
                m_Servers = value
                NotifyOfPropertyChange(Function() Servers)

            End If
        End Set
    End Property

    Public Property DefaultServerIndex As Integer
        Get
            Return m_DefaultServerIndex
        End Get
        Set(value As Integer)
            If Not m_DefaultServerIndex = value Then
                m_DefaultServerIndex = value
                NotifyOfPropertyChange(Function() DefaultServerIndex)
            End If
        End Set
    End Property

    Public Property DefaultServer As String
        Get
            Return m_DefaultServer
        End Get
        Set(value As String)
            If Not m_DefaultServer = value Then
                m_DefaultServer = value
                NotifyOfPropertyChange(Function() DefaultServer)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Compared with the literal (local) by CheckLogin and SaveEm2DbSettings, which map it to
    ''' localhost or leave it out of the saved list.
    ''' </summary>
    Public Property SelectedServer As String
        Get
            Return m_SelectedServer
        End Get
        Set(value As String)
            If Not m_SelectedServer = value Then
                m_SelectedServer = value
                NotifyOfPropertyChange(Function() SelectedServer)
            End If
        End Set
    End Property

    Public Property EM2DBUserName As String
        Get
            Return m_EM2DBUserName
        End Get
        Set(value As String)
            If Not m_EM2DBUserName = value Then
                m_EM2DBUserName = value
                NotifyOfPropertyChange(Function() EM2DBUserName)
            End If
        End Set
    End Property

    Public Property LoginValid() As Boolean
        Get
            Return m_LoginValid
        End Get
        Set(value As Boolean)
            ' Notifies on every assignment, even when the value is unchanged, so each
            ' GatherPassword run refreshes any binding.
            m_LoginValid = value
            NotifyOfPropertyChange(Function() LoginValid)
        End Set
    End Property

    Public Property SavePassword() As Boolean
        Get
            Return m_SavePassword
        End Get
        Set(value As Boolean)
            m_SavePassword = value

            NotifyOfPropertyChange(Function() SavePassword)



        End Set
    End Property



#End Region



    ''' <summary>
    ''' Order matters here: the aggregator is needed by LoadServers' error path, and the user name
    ''' must be read before the password because it is the Decrypt key.
    ''' </summary>
    Sub New(eventAgg As IEventAggregator)


        ' Must be assigned before LoadServers runs, because its catch block publishes through this
        ' field.
        m_EventAgg = eventAgg
        m_EventAgg.Subscribe(Me)
        

        ' Start from empty strings; LoadServers then replaces SelectedServer with the LastServer
        ' setting.
        DefaultServer = String.Empty
        SelectedServer = String.Empty

        LoadServers()

        ' The default user is Admin unless the licence is hosted, in which case the default is an
        ' empty name.
        EM2DBUserName = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastUser", IIf(Email2DB.Core.MyLicence.Hosted = True, "", "Admin"))


        ' The stored text, written by SaveEm2DbSettings with Boolean.ToString, is converted to
        ' Boolean implicitly, so "False" gives False.
        SavePassword = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "SavePassword", "False")

        ' Passes the stored LastPassword text and the user name to HashHelper.Decrypt, mirroring
        ' the Encrypt call with the same user name in CheckLogin.
        EM2DBPassword = HH.Decrypt(GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastPassword", ""), EM2DBUserName)

        CancelCommand = New DelegateCommand(AddressOf ExecuteCancelCommand, AddressOf CanExecuteCancelCommand)
        ' Gives the command GatherPassword as its action and, through CanExecuteConnectCommand,
        ' IsValidPassword as its can-execute test.
        ConnectCommand = New RelayCommand(Of IWrappedParameter(Of String))(AddressOf GatherPassword, CanExecuteConnectCommand())
        HelpCommand = New DelegateCommand(AddressOf ExecuteHelpCommand, AddressOf CanExecuteHelpCommand)

    End Sub


    Public Property ConnectCommand As RelayCommand(Of IWrappedParameter(Of String))

    Private Function CanExecuteConnectCommand() As Func(Of IWrappedParameter(Of String), Boolean)
        Return AddressOf IsValidPassword
    End Function

    ''' <summary>
    ''' Counts a missing or empty user name and server in ErrorLevel and fails if either is counted.
    ''' The password must be non-null and, unless the user name is exactly Admin, longer than three
    ''' characters. For example, user bob, server srv and password abc fail on length, abcd passes,
    ''' and Admin passes with an empty password.
    ''' </summary>
    Private Function IsValidPassword(Password As IWrappedParameter(Of String)) As Boolean

        Dim ErrorLevel As Integer = 0
        If EM2DBUserName IsNot Nothing Then
            If EM2DBUserName.Length = 0 Then
                ErrorLevel += 1
            End If
        Else
            ErrorLevel += 1
        End If

        If SelectedServer IsNot Nothing Then
            If SelectedServer.Length = 0 Then
                ErrorLevel += 1
            End If
        Else
            ErrorLevel += 1
        End If

        ' A null password fails even for Admin.
        If Password.Value Is Nothing Then
            Return False
        End If

        If Password.Value.Length = 0 And Not EM2DBUserName = "Admin" Then
            Return False
        End If

        If Password.Value.Length <= 3 And Not EM2DBUserName = "Admin" Then
            Return False
        End If

        If ErrorLevel > 0 Then

            Return False

        End If

        Return True

    End Function


    Public Property CancelCommand As ICommand

    Private Function CanExecuteCancelCommand() As Boolean
        Return True


    End Function

    ''' <summary>
    ''' Shuts down the whole application, not just the dialog.
    ''' </summary>
    Private Sub ExecuteCancelCommand()


        My.Application.Shutdown()


    End Sub

    Public Property HelpCommand As ICommand

    Private Function CanExecuteHelpCommand() As Boolean
        Return True


    End Function

    Private Sub ExecuteHelpCommand()

    End Sub


#Region "Events"


    ''' <summary>
    ''' Carries the login result; raised by GatherPassword after CheckLogin runs, and by
    ''' CheckCredentials when no reset flag is given.
    ''' </summary>
    Public Event OnLoginValid(ByVal IsValid As Boolean)

#End Region

    ''' <summary>
    ''' Silent login with the saved password; when SavePassword is off it returns False without
    ''' trying. The login runs before the command line is scanned, so with -resetcred in any letter
    ''' case the settings CheckLogin may just have saved are overwritten with blanks, and False is
    ''' returned without raising OnLoginValid.
    ''' </summary>
    Public Function CheckCredentials() As Boolean
        If SavePassword Then

            Dim LValid As Boolean = CheckLogin(EM2DBPassword)

            Dim ArgsList() As String = System.Environment.GetCommandLineArgs

            If ArgsList.Length > 0 Then

                For Each Arg As String In ArgsList

                    If Arg.ToLower = "-resetcred" Then
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "SavePassword", "False")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "SaveLyncPassword", "False")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastServer", "")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastUser", "")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastPassword", "")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncDomain", "")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncUsername", "")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LyncPassword", "")
                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "EnableMessageProcessing", "False")

                        SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "EnableMonitoring", "False")

                        Return False
                    End If
                Next
            End If


            RaiseEvent OnLoginValid(LValid)

            Return LValid

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Builds Servers from settings: (local) comes first when a licence exists that is neither
    ''' remote-admin nor hosted. Then each non-empty, not-yet-listed entry of the
    ''' semicolon-separated RemoteServers value is added, so a;;b;a yields a and b. Failures are
    ''' published as an ErrorLogEvent rather than thrown, leaving whatever was built so far.
    ''' </summary>
    Private Sub LoadServers()
        Try

            ' A fresh instance each call, so the Servers setter notifies.
            Servers = New ObservableCollection(Of String)

            ' This local shadows the DefaultServer property, which therefore keeps the empty value
            ' set in the constructor.
            Dim DefaultServer As String = GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastServer", "")
            If Email2DB.Core.MyLicence IsNot Nothing Then
                If Not Email2DB.Core.MyLicence.ISRemoteAdmin = True And Not Email2DB.Core.MyLicence.Hosted = True Then
                    Servers.Add("(local)")
                End If
            End If

            For Each srv As String In Split(GetSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "RemoteServers", ""), ";")

                If srv IsNot Nothing Then
                    If srv.Length > 0 AndAlso Not Servers.Contains(srv) Then
                        Servers.Add(srv)

                        If srv = DefaultServer Then
                            DefaultServerIndex = Servers.Count

                        End If
                    End If

                End If

            Next

            ' Selects the last used server even when it is not one of the listed entries.
            SelectedServer = DefaultServer

        Catch ex As Exception


            Dim ErrEvent As New ErrorLogEvent
            ErrEvent.ErrorMessage = "Loading of Email2DB servers failed due to an Exception"

            ErrEvent.ErrorNumber = 0
            ErrEvent.ErrorSection = "LoginDialogViewModel.LoadServers"
            ErrEvent.ExceptionDetail = ex
            m_EventAgg.Publish(ErrEvent)

        End Try
    End Sub

    ''' <summary>
    ''' Joins the servers into the RemoteServers format that LoadServers reads back. (local) is left
    ''' out, duplicates are dropped and the selected server is appended if missing. Wrapping both
    ''' sides in semicolons makes the test match whole names only: with a;ab; built, b is still
    ''' added because ;a;ab; does not contain ;b;.
    ''' </summary>
    Private Sub SaveEm2DbSettings(Optional ByVal Password As String = "")
        Try
            Dim strServers As String = String.Empty

            For Each SRV As String In Servers

                If Not SRV = "(local)" AndAlso Not (";" & strServers).Contains(";" & SRV & ";") Then
                    strServers = strServers & SRV & ";"

                End If

            Next

            If Not SelectedServer = "(local)" AndAlso Not (";" & strServers).Contains(";" & SelectedServer & ";") Then
                strServers = strServers & SelectedServer & ";"
            End If

            ' Mid from the last position returns the final character, so a;b; loses its trailing
            ' semicolon and becomes a;b.
            If strServers.Length > 0 AndAlso Mid(strServers, strServers.Length, strServers.Length) = ";" Then
                strServers = Mid(strServers, 1, strServers.Length - 1)
            End If


            SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastUser", EM2DBUserName)
            SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastServer", SelectedServer)

            SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "RemoteServers", strServers)
            SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "SavePassword", SavePassword.ToString)

        Catch ex As Exception


            Dim ErrEvent As New ErrorLogEvent
            ErrEvent.ErrorMessage = "Saving of Email2DB settings failed due to an Exception"

            ErrEvent.ErrorNumber = 0
            ErrEvent.ErrorSection = "LoginDialogViewModel.SaveEm2DbSettings"
            ErrEvent.ExceptionDetail = ex
            m_EventAgg.Publish(ErrEvent)

        End Try
    End Sub

    ''' <summary>
    ''' Counts the attempt as successful only when the server reports Connected and GetAll leaves a
    ''' non-empty Accounts collection. On success it saves the server settings, then either stores
    ''' the password encrypted with the user name as key or clears LastPassword, depending on
    ''' SavePassword. Exceptions are published as an ErrorLogEvent and end in False.
    ''' </summary>
    Private Function CheckLogin(Password As String) As Boolean


        Dim HH As New HashHelper
        Try

            Dim Server As String

            ' (local) is only the display name; the login itself goes to localhost.
            If SelectedServer = "(local)" Then
                SelectedServer = "(local)"
                Server = "localhost"
            Else
                Server = SelectedServer
            End If


            Email2DB.Core.Server.Login(Server, EM2DBUserName, Password)

            If Email2DB.Core.Server.Connected Then

                Email2DB.Core.Server.GetAll()

                If Email2DB.Core.Accounts IsNot Nothing Then

                    If Email2DB.Core.Accounts.Count > 0 Then
                        Dim Hashed As String = HH.Encrypt(Password, EM2DBUserName)

                        SaveEm2DbSettings(Password)
                        If SavePassword = True Then

                            SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastPassword", Hashed)
                        Else
                            SaveSetting(My.Application.Info.AssemblyName, "EM2DBLyncClient", "LastPassword", "")
                        End If
                        Return True
                    End If
                End If

            End If

        Catch ex As Exception


            Dim ErrEvent As New ErrorLogEvent
            ErrEvent.ErrorMessage = "Unable to connect to the specified Email2Db Server due to an Exception"

            ErrEvent.ErrorNumber = 0
            ErrEvent.ErrorSection = "LoginDialogViewModel.CheckLogin"
            ErrEvent.ExceptionDetail = ex
            m_EventAgg.Publish(ErrEvent)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Action of ConnectCommand. It returns without raising anything or changing LoginValid for a
    ''' null password, or for an empty one unless the user name contains Admin anywhere, which is
    ''' looser than the exact match in IsValidPassword. Otherwise LoginValid takes CheckLogin's
    ''' result and OnLoginValid reports it.
    ''' </summary>
    Private Sub GatherPassword(Password As IWrappedParameter(Of String))

        Try
            If Password.Value Is Nothing Then
                Exit Sub
            End If

            If Password.Value.Length = 0 And Not EM2DBUserName.Contains("Admin") Then
                Exit Sub
            End If


            If CheckLogin(Password.Value) Then

                LoginValid = True

            Else

                LoginValid = False

            End If

            RaiseEvent OnLoginValid(LoginValid)

        Catch ex As Exception


            Dim ErrEvent As New ErrorLogEvent
            ErrEvent.ErrorMessage = "Unable to verify the password for the specified Email2Db Server due to an Exception"

            ErrEvent.ErrorNumber = 0
            ErrEvent.ErrorSection = "LoginDialogViewModel.GatherPassword"
            ErrEvent.ExceptionDetail = ex
            m_EventAgg.Publish(ErrEvent)
        End Try

    End Sub


End Class
End Namespace
