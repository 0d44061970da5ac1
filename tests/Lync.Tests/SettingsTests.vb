Imports Email2DBLyncClient.Models

''' <summary>
''' Settings job (J2): the settings view edits Models.Settings; SaveSettingsCommand is enabled only while
''' Settings.HasChanges is True (MainSettingsViewModel.CanExecuteSaveSettingsCommand).
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub EditingASettingEnablesSaveUntilHasChangesIsCleared()
        Dim s As New Settings
        s.HasChanges = False
        s.PollingInterval = 10
        Assert.True(s.HasChanges)
        s.HasChanges = False
        Assert.False(s.HasChanges)
    End Sub
End Class

''' <summary>
''' Login and settings jobs (J1, J2): Connect and Save are RelayCommand(Of T): CanExecute asks the view
''' model's rule with the wrapped password, Execute hands the same parameter to GatherPassword.
''' </summary>
Public Class CommandTests
    <Fact>
    Public Sub RelayCommandAsksItsRuleAndPassesTheParameter()
        Dim got As String = Nothing
        Dim cmd As New Email2DBLyncClient.RelayCommand(Of String)(Sub(p) got = p, Function(p) p.Length > 3)
        Assert.False(cmd.CanExecute("abc"))
        Assert.True(cmd.CanExecute("abcd"))
        cmd.Execute("secret")
        Assert.Equal("secret", got)
    End Sub
End Class
