' Holds the client's connection, email and processing settings as bindable properties, and tracks
' whether any of them changed since HasChanges was last cleared. Every setter goes through
' OnPropertyChanged, which raises PropertyChanged. For any property other than HasChanges, it
' first sets HasChanges to True, so a listener sees the changed flag flip before it sees the
' changed property. Most setters skip values equal to the current one, while HasChanges,
' EnableMonitoring and EnableMessageProcessing notify on every assignment. Callers clear the flag
' by setting HasChanges to False, which raises only the HasChanges notification.
Imports System.ComponentModel

Namespace Models
    Public Class Settings
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Starts False and is set True by OnPropertyChanged whenever any other property reports a
        ''' change.
        ''' </summary>
        Private m_HasChanges As Boolean = False
        Private m_LyncDomain As String = String.Empty
        Private m_LyncUsername As String = String.Empty
        Private m_LyncPassword As String = String.Empty
        Private m_SaveLyncPassword As Boolean
        Private m_ReportEmailAddress As String = String.Empty
        Private m_GlobalFromEmailAddress As String = String.Empty
        Private m_Email2DBAccountId As String = String.Empty
        Private m_Email2DBTriggerId As String = String.Empty
        Private m_EnableMonitoring As Boolean
        Private m_EnableMessageProcessing As Boolean
        Private m_PollingInterval As Integer

#Region "Properties"
        Public Property HasChanges() As Boolean
            Get
                Return m_HasChanges
            End Get
            Set(value As Boolean)
                ' There is no equality check here, so assigning the current value still raises a
                ' HasChanges notification.
                m_HasChanges = value
                OnPropertyChanged("HasChanges")
            End Set
        End Property
        Public Property LyncDomain() As String
            Get
                Return m_LyncDomain
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing as equal to an empty string, so assigning
                ' Nothing while the field is empty is ignored and the field keeps String.Empty. A
                ' real change, such as from "" to "corp", is stored and marks the settings as
                ' changed.
                If value <> m_LyncDomain Then
                    m_LyncDomain = value
                    OnPropertyChanged("LyncDomain")
                End If
            End Set
        End Property
        Public Property LyncUsername() As String
            Get
                Return m_LyncUsername
            End Get
            Set(value As String)
                If value <> m_LyncUsername Then
                    m_LyncUsername = value
                    OnPropertyChanged("LyncUsername")
                End If
            End Set
        End Property
        Public Property LyncPassword() As String
            Get
                Return m_LyncPassword
            End Get
            Set(value As String)
                If value <> m_LyncPassword Then
                    m_LyncPassword = value
                    OnPropertyChanged("LyncPassword")
                End If
            End Set
        End Property
        Public Property SaveLyncPassword() As Boolean
            Get
                Return m_SaveLyncPassword
            End Get
            Set(value As Boolean)
                If value <> m_SaveLyncPassword Then
                    m_SaveLyncPassword = value
                    OnPropertyChanged("SaveLyncPassword")
                End If
            End Set
        End Property
        Public Property Email2DBAccountId() As String
            Get
                Return m_Email2DBAccountId
            End Get
            Set(value As String)
                If value <> m_Email2DBAccountId Then
                    m_Email2DBAccountId = value
                    OnPropertyChanged("Email2DBAccountId")
                End If
            End Set
        End Property
        Public Property Email2DBTriggerId() As String
            Get
                Return m_Email2DBTriggerId
            End Get
            Set(value As String)
                If value <> m_Email2DBTriggerId Then
                    m_Email2DBTriggerId = value
                    OnPropertyChanged("Email2DBTriggerId")
                End If
            End Set
        End Property
        Public Property ReportEmailAddress() As String
            Get
                Return m_ReportEmailAddress
            End Get
            Set(value As String)
                If value <> m_ReportEmailAddress Then
                    m_ReportEmailAddress = value
                    OnPropertyChanged("ReportEmailAddress")
                End If
            End Set
        End Property
        Public Property GlobalFromEmailAddress() As String
            Get
                Return m_GlobalFromEmailAddress
            End Get
            Set(value As String)
                If value <> m_GlobalFromEmailAddress Then
                    m_GlobalFromEmailAddress = value
                    OnPropertyChanged("GlobalFromEmailAddress")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 0 and is stored as given, because no range is enforced here.
        ''' </summary>
        Public Property PollingInterval() As Integer
            Get
                Return m_PollingInterval
            End Get
            Set(value As Integer)
                If value <> m_PollingInterval Then
                    m_PollingInterval = value
                    OnPropertyChanged("PollingInterval")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Unlike the string properties, this setter notifies and sets HasChanges even when the
        ''' same value is assigned again.
        ''' </summary>
        Public Property EnableMonitoring() As Boolean
            Get
                Return m_EnableMonitoring
            End Get
            Set(value As Boolean)
                m_EnableMonitoring = value
                OnPropertyChanged("EnableMonitoring")
            End Set
        End Property
        Public Property EnableMessageProcessing() As Boolean
            Get
                Return m_EnableMessageProcessing
            End Get
            Set(value As Boolean)
                m_EnableMessageProcessing = value
                OnPropertyChanged("EnableMessageProcessing")
            End Set
        End Property

#End Region

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Sub OnPropertyChanged(name As String)
            ' The name check stops endless recursion. Setting HasChanges below re-enters this
            ' method with "HasChanges", which then only raises the event.
            If name <> "HasChanges" Then
                HasChanges = True
            End If
            ' For a change to LyncDomain, listeners receive HasChanges first, from the nested
            ' call, and then LyncDomain.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

    End Class
End Namespace
