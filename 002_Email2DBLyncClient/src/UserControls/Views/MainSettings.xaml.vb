Imports System.Windows.Controls
Imports System.Windows.Input
Imports Email2DBLyncClient.Helpers
Imports Email2DBLyncClient.ViewModels

Namespace UserControls.Views
    ''' <summary>
    ''' Interaction logic for MainSettings.xaml
    ''' </summary>
    Partial Public Class MainSettings
        Inherits UserControl


        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

        Private Sub lyncPassword_PasswordChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles lyncPassword.PasswordChanged
            DirectCast(DataContext, UserControls.ViewModels.MainSettingsViewModel).PasswordChangedCommand.Execute(New PasswordBoxHelper(Me.lyncPassword))
        End Sub

        Private Sub em2dbAccountName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles em2dbAccountName.SelectionChanged
            DirectCast(DataContext, UserControls.ViewModels.MainSettingsViewModel).AccountChangedAction()
        End Sub

        ''' <summary>
        ''' Pressing Enter saves from the password box, passing a PasswordBoxHelper over the box,
        ''' the same argument the SAVE button's SaveSettings action sends.
        ''' </summary>
        Private Sub lyncPassword_KeyDown(sender As Object, e As KeyEventArgs) Handles lyncPassword.KeyDown
            If e.Key = Key.Enter Then
                'Force the setting of the password value to the VM since there is no way to bind to PasswordBox
                Dim passwordSetter = New PasswordBoxHelper(Me.lyncPassword)
                Me.btnSave.Command.Execute(passwordSetter)
            End If
        End Sub
    End Class
End Namespace
