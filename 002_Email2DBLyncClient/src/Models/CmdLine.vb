' Holds a Cmd and Value string pair for binding; each setter stores its value and raises
' PropertyChanged through OnPropertyChanged once VerifyPropertyName finds the name among the
' object's properties, with no dirty tracking as Account has.
Imports System.ComponentModel
Namespace Models

Public Class CmdLine
    Implements INotifyPropertyChanged

    Private m_Cmd As String
    Property Cmd() As String
        Get
            Return m_Cmd
        End Get
        Set(value As String)
            m_Cmd = value
            OnPropertyChanged("Cmd")
        End Set
    End Property
    Private m_Value As String
    Property Value() As String
        Get
            Return m_Value
        End Get
        Set(value As String)
            m_Value = value
            OnPropertyChanged("Value")
        End Set
    End Property

    'On Property Changed Event Implementation
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        If Me.VerifyPropertyName(propertyName) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    'Verify Property Exist
    Public Function VerifyPropertyName(ByVal propertyName As String) As Boolean
        ' TypeDescriptor looks the name up among this instance's properties; a miss, as for a
        ' misspelt name, returns False and OnPropertyChanged stays silent.
        If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
            Dim msg As String = "Invalid property name: " & propertyName
            Return False
        End If

        Return True

    End Function

End Class
End Namespace
