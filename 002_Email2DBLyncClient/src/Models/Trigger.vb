' Represents one trigger with its fields and actions as a bindable object. It records whether the
' trigger was created locally and whether any property was assigned since creation. Setters raise
' PropertyChanged through OnPropertyChanged. That method first uses TypeDescriptor to confirm the
' name is a real property, and only then marks the trigger dirty and notifies.
Imports System.ComponentModel

Namespace Models
Public Class Trigger
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set only by OnPropertyChanged; nothing in this class clears it.
    ''' </summary>
    Private m_IsDirty As Boolean
    Private m_IsNew As Boolean
    Private m_Id As String
    Private m_Enabled As Integer
    Private m_TriggerName As String
    Private m_TriggerFields As List(Of TriggerField)
    Private m_TriggerActions As List(Of TriggerAction)

    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return m_IsDirty
        End Get
    End Property

    ''' <summary>
    ''' Assigning IsNew bypasses OnPropertyChanged, so it neither notifies nor marks the trigger
    ''' dirty.
    ''' </summary>
    Public Property IsNew() As Boolean
        Get
            Return m_IsNew
        End Get
        Set(value As Boolean)
            m_IsNew = value
        End Set
    End Property

    Public Property ID() As String
        Get
            Return m_Id
        End Get
        Set(value As String)
            m_Id = value
            OnPropertyChanged("ID")
        End Set
    End Property

    Public Property Enabled() As Integer
        Get
            Return m_Enabled
        End Get
        Set(value As Integer)
            m_Enabled = value
            OnPropertyChanged("Enabled")
        End Set
    End Property

    Public Property TriggerName() As String
        Get
            Return m_TriggerName
        End Get
        Set(value As String)
            m_TriggerName = value
            OnPropertyChanged("TriggerName")
        End Set
    End Property

    ''' <summary>
    ''' Holds the list reference as given. Adding or removing items in the list does not raise
    ''' PropertyChanged or set IsDirty; only replacing the whole list does.
    ''' </summary>
    Public Property TriggerFields() As List(Of TriggerField)
        Get
            Return m_TriggerFields
        End Get
        Set(value As List(Of TriggerField))
            m_TriggerFields = value
            OnPropertyChanged("TriggerFields")
        End Set
    End Property

    Public Property TriggerActions() As List(Of TriggerAction)
        Get
            Return m_TriggerActions
        End Get
        Set(value As List(Of TriggerAction))
            m_TriggerActions = value
            OnPropertyChanged("TriggerActions")
        End Set
    End Property

    ''' <summary>
    ''' A trigger starts as new and not dirty, with both lists left as Nothing until they are
    ''' assigned.
    ''' </summary>
    Public Sub New()
        IsNew = True
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        ' A name that matches no property, such as a misspelled name passed by a setter, is
        ' dropped silently, with no event and no dirty mark.
        If VerifyPropertyName(propertyName) Then
            m_IsDirty = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    ''' <summary>
    ''' Checks if a property already exists.
    ''' </summary>
    Public Function VerifyPropertyName(propertyName As String) As Boolean
        ' Verify that the property name matches a real,  
        ' public, instance property on this object.
        If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
            Dim msg As String = "Invalid property name: " & propertyName
            Return False
        Else
            Return True
        End If
    End Function
End Class
End Namespace
