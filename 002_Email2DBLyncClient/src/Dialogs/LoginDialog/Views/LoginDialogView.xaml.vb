' Code-behind for the login dialog. Connect wraps the password box in a PasswordBoxHelper for the
' view model's ConnectCommand, then closes with True whatever the login result, which stays in
' LoginValid. Cancel closes with False.
Imports System.Windows
Imports Email2DBLyncClient.Dialogs.LoginDialog.ViewModels

Namespace Dialogs.LoginDialog.Views
Public Class LoginDialogView

    Private vm As LoginDialogViewModel

    Private Sub btnConnect_Click(sender As Object, e As RoutedEventArgs) Handles btnConnect.Click
        vm = DataContext
        vm.ConnectCommand.Execute(New Helpers.PasswordBoxHelper(txtPassword))
        Me.DialogResult = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click

    End Sub
End Class
End Namespace
