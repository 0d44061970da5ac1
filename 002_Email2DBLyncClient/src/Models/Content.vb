' Wraps one object behind the db property. The backing field is Shared, so every Content instance
' sees the same value, while a set raises PropertyChanged, named "Content", only on the instance
' used.
Imports System.ComponentModel
Namespace Models

Public Class Content
    Implements INotifyPropertyChanged

    Private Shared m_Content As Object
    Property db() As Object
        Get
            Return m_Content
        End Get
        Set(ByVal value As Object)
            m_Content = value
            OnPropertyChanged("Content")
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal name As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

End Class
End Namespace
