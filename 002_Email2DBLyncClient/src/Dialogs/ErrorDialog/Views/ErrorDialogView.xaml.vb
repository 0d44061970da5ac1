' Code-behind for the error dialog; OK closes it with a True result.
Imports System.Windows

Namespace Dialogs.ErrorDialog.Views
Public Class ErrorDialogView

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
End Namespace
