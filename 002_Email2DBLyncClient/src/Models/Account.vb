' Holds one account record for binding. Every setter except IsNew's stores its value and calls
' OnPropertyChanged, which first checks the name against the object's own properties through
' TypeDescriptor, then marks the object dirty and raises PropertyChanged. IsNew starts True from
' the constructor and changes without notification, so neither it nor construction sets IsDirty.
Imports System.ComponentModel
Namespace Models

Public Class Account
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Becomes True on the first notified property change and nothing in this class clears it, so a
    ''' freshly constructed Account reads False until a notifying setter runs.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return m_IsDirty
        End Get
    End Property
    Private m_IsDirty As Boolean
    Property IsNew() As Boolean
        Get
            Return m_IsNew
        End Get
        Set(value As Boolean)
            m_IsNew = value
        End Set
    End Property
    Private m_IsNew As Boolean
    Property ID() As String
        Get
            Return m_Id
        End Get
        Set(ByVal value As String)
            m_Id = value
            OnPropertyChanged("ID")
        End Set
    End Property
    Private m_Id As String

    'CompanyID
    Property OrganisationID() As String
        Get
            Return m_OrganisationId
        End Get
        Set(value As String)
            m_OrganisationId = value
            OnPropertyChanged("OrganisationID")
        End Set
    End Property
    Private m_OrganisationId As String
    Private m_Enabled As Integer
    Property Enabled() As Integer
        Get
            Return m_Enabled
        End Get
        Set(value As Integer)
            m_Enabled = value
            OnPropertyChanged("Enabled")
        End Set
    End Property
    Private m_AccountName As String
    Property AccountName() As String
        Get
            Return m_AccountName
        End Get
        Set(value As String)
            m_AccountName = value
            OnPropertyChanged("AccountName")
        End Set
    End Property

    Private m_Triggers As List(Of Trigger)
    ''' <summary>
    ''' The setter only swaps the list reference; adding or removing Trigger items in the current
    ''' list raises nothing and leaves IsDirty unchanged.
    ''' </summary>
    Property Triggers() As List(Of Trigger)
        Get
            Return m_Triggers
        End Get
        Set(value As List(Of Trigger))
            m_Triggers = value
            OnPropertyChanged("Triggers")
        End Set
    End Property

    'On Property Changed Event Implementation
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    Public Sub New()
        Me.IsNew = True
    End Sub

    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        ' An unknown name, such as "Foo", makes VerifyPropertyName return False, so neither the
        ' dirty flag nor the event fires.
        If Me.VerifyPropertyName(propertyName) Then
            m_IsDirty = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    'Verify Property Exist
    Public Function VerifyPropertyName(ByVal propertyName As String) As Boolean
        If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
            Dim msg As String = "Invalid property name: " & propertyName
            Return False
        End If

        Return True

    End Function

End Class
End Namespace
