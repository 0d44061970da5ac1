' Holds the editable settings of one trigger action as bindable properties: strings for the action
' class, ID, popup text and style, file and export names, report name, data, mail body,
' recipients, sender and subject, two Int32 values, and a scheduled date. Every public setter
' except IsNew passes its own name to OnPropertyChanged. That method checks the name with
' VerifyPropertyName, then sets the shared dirty flag and raises PropertyChanged for WPF bindings.
' The constructor marks the object as new without making it dirty, so a caller can tell a fresh
' record from an edited one.
Imports System.ComponentModel

Namespace Models
    Public Class TriggerAction
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Set to True by OnPropertyChanged and never cleared in this class, so it stays True for
        ''' the life of the object after the first accepted change. Setters do not compare old and
        ''' new values, so assigning the same value again still marks the object dirty.
        ''' </summary>
        Private m_IsDirty As Boolean
        Public ReadOnly Property IsDirty As Boolean
            Get
                Return m_IsDirty
            End Get
        End Property

        Private m_IsNew As Boolean
        ''' <summary>
        ''' Unlike the other properties, this setter skips OnPropertyChanged, so changing it neither
        ''' marks the object dirty nor notifies bindings.
        ''' </summary>
        Public Property IsNew As Boolean
            Get
                Return m_IsNew
            End Get
            Set(value As Boolean)
                m_IsNew = value
            End Set
        End Property

        Private m_ActionClass As String
        Public Property ActionClass As String
            Get
                Return m_ActionClass
            End Get

            Set(value As String)
                m_ActionClass = value
                ' The literal must match the property name exactly. A misspelt name makes
                ' VerifyPropertyName return False, which drops both the dirty flag and the event.
                OnPropertyChanged("ActionClass")
            End Set
        End Property

        Private m_Id As String
        Public Property ID As String
            Get
                Return m_Id
            End Get

            Set(value As String)
                m_Id = value
                OnPropertyChanged("ID")
            End Set
        End Property

        Private m_Enabled As Int32
        ''' <summary>
        ''' Stored as Int32 with no range check, so any integer is accepted; an unassigned value is
        ''' 0.
        ''' </summary>
        Public Property Enabled As Int32
            Get
                Return m_Enabled
            End Get

            Set(value As Int32)
                m_Enabled = value
                OnPropertyChanged("Enabled")
            End Set
        End Property

        Private m_PopupMessage As String
        Public Property PopupMessage As String
            Get
                Return m_PopupMessage
            End Get
            Set(value As String)
                m_PopupMessage = value
                OnPropertyChanged("PopupMessage")
            End Set
        End Property

        Private m_PopupStyle As String
        Public Property PopupStyle As String
            Get
                Return m_PopupStyle
            End Get
            Set(value As String)
                m_PopupStyle = value
                OnPropertyChanged("PopupStyle")
            End Set
        End Property

        Private m_Filename As String
        Public Property Filename As String
            Get
                Return m_Filename
            End Get

            Set(value As String)
                m_Filename = value
                OnPropertyChanged("Filename")
            End Set
        End Property

        Private m_LineTerminator As String
        Public Property LineTerminator As String
            Get
                Return m_LineTerminator
            End Get

            Set(value As String)
                m_LineTerminator = value
                OnPropertyChanged("LineTerminator")
            End Set
        End Property

        Private m_Export As Int32
        Public Property Export As Int32
            Get
                Return m_Export
            End Get
            Set(value As Int32)
                m_Export = value
                OnPropertyChanged("Export")
            End Set
        End Property

        Private m_ExportFilename As String
        Public Property ExportFilename As String
            Get
                Return m_ExportFilename
            End Get

            Set(value As String)
                m_ExportFilename = value
                OnPropertyChanged("ExportFilename")
            End Set
        End Property

        Private m_ReportName As String
        Public Property ReportName As String
            Get
                Return m_ReportName
            End Get
            Set(value As String)
                m_ReportName = value
                OnPropertyChanged("ReportName")
            End Set
        End Property

        Private m_Data As String
        Public Property Data As String
            Get
                Return m_Data
            End Get
            Set(value As String)
                m_Data = value
                OnPropertyChanged("Data")
            End Set
        End Property

        Private m_Body As String
        Public Property Body As String
            Get
                Return m_Body
            End Get
            Set(value As String)
                m_Body = value
                OnPropertyChanged("Body")
            End Set
        End Property

        Private m_SendTo As String
        Public Property SendTo As String
            Get
                Return m_SendTo
            End Get

            Set(value As String)
                m_SendTo = value
                OnPropertyChanged("SendTo")
            End Set
        End Property

        Private m_From As String
        Public Property From As String
            Get
                Return m_From
            End Get

            Set(value As String)
                m_From = value
                OnPropertyChanged("From")
            End Set
        End Property

        Private m_Subject As String
        Public Property Subject As String
            Get
                Return m_Subject
            End Get

            Set(value As String)
                m_Subject = value
                OnPropertyChanged("Subject")
            End Set
        End Property

        ''' <summary>
        ''' An unassigned Date holds the language default of 1 January 0001 at midnight, so that
        ''' value cannot be told apart from one set explicitly.
        ''' </summary>
        Private m_ScheduleOn As Date
        Public Property ScheduleOn As Date
            Get
                Return m_ScheduleOn
            End Get

            Set(value As Date)
                m_ScheduleOn = value
                OnPropertyChanged("ScheduleOn")
            End Set
        End Property

        ''' <summary>
        ''' Going through the IsNew property rather than a notifying setter leaves IsDirty False, so
        ''' a fresh instance reads as new and clean.
        ''' </summary>
        Public Sub New()
            IsNew = True
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The dirty flag is set before the event is raised, so a handler that reads IsDirty
        ''' already sees True. Being Overridable lets a derived class add work around the
        ''' notification.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(propertyName As String)
            If VerifyPropertyName(propertyName) Then
                m_IsDirty = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End Sub

        ''' <summary>
        ''' TypeDescriptor.GetProperties(Me) lists this object's public instance properties, and its
        ''' name indexer yields Nothing when none matches, e.g. "Subjet" instead of "Subject".
        ''' Debug.Fail shows an assertion only in Debug builds; in Release the method just returns
        ''' False and the change goes unreported.
        ''' </summary>
        Function VerifyPropertyName(propertyName As String) As Boolean
            ' Verify that the property name matches a real,  
            ' public, instance property on this object.
            If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
                Dim msg As String = "Invalid property name: " & propertyName
                Debug.Fail(msg)

                Return False
            End If

            Return True
        End Function
    End Class
End Namespace
