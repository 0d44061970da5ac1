' Shows or hides the window in response to minimize events that arrive through the view model's
' event aggregator. The subscription happens in the Loaded handler, so no events are handled
' before the window loads.
Imports System.Windows
Imports Email2DBLyncClient.ViewModels
Imports Email2DBCore
Imports Email2DBLyncClient.Views

Imports Caliburn

Namespace Views
Public Class MainView
    Implements Caliburn.Micro.IHandle(Of MinimizeFromViewEvent)
    Dim eventAgg As Caliburn.Micro.IEventAggregator
    Dim vm As MainViewModel


    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        trayIcon.Dispose()
        MyBase.OnClosing(e)
    End Sub

    Public Sub Handle(message As MinimizeFromViewEvent) Implements Caliburn.Micro.IHandle(Of MinimizeFromViewEvent).Handle
        If message.Minimize Then
            Me.Topmost = False
            Me.Hide()
        Else
            ' The settings view is requested only when the event names "Settings" and Loaded has
            ' already set the view model.
            If message.UcView = "Settings" And Not vm Is Nothing Then
                Dim ss As New ShowSettingsViewEvent
                ss.ShowSettings = True
                eventAgg.Publish(ss)
            End If
            Me.Topmost = True
            Me.Show()
        End If
    End Sub

    Private Sub MetroWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' The DataContext is expected to be a MainViewModel that supplies the shared aggregator.
        vm = Me.DataContext
        eventAgg = vm.EventAgg

        eventAgg.Subscribe(Me)
        vm.LoadedAction()
    End Sub
End Class
End Namespace
