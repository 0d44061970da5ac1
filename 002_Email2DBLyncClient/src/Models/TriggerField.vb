' Holds the settings of one trigger field as bindable properties: an ID, a name, text to look for,
' an environment variable name, an insert field name, a default value, a string of characters, and
' several Int32 values including a character count. It follows the same change pattern as
' TriggerAction. Each setter except IsNew passes its own name to OnPropertyChanged, which
' validates the name through VerifyPropertyName, sets the shared dirty flag and raises
' PropertyChanged. The constructor marks the instance new but not dirty.
Imports System.ComponentModel

Namespace Models
    Public Class TriggerField
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Only OnPropertyChanged writes this, and only ever True. Nothing in this class resets it,
        ''' so it stays True after the first accepted change, even one that assigns an unchanged
        ''' value.
        ''' </summary>
        Private m_IsDirty As Boolean
        Public ReadOnly Property IsDirty As Boolean
            Get
                Return m_IsDirty
            End Get
        End Property

        Private m_IsNew As Boolean
        ''' <summary>
        ''' Plain setter with no notification, so flipping IsNew does not make the object dirty or
        ''' update bindings.
        ''' </summary>
        Public Property IsNew As Boolean
            Get
                Return m_IsNew
            End Get
            Set(value As Boolean)
                m_IsNew = value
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
        Public Property Enabled As Int32
            Get
                Return m_Enabled
            End Get

            Set(value As Int32)
                m_Enabled = value
                OnPropertyChanged("Enabled")
            End Set
        End Property

        Private m_EnvironmentVarName As String
        Public Property EnvironmentVarName As String
            Get
                Return m_EnvironmentVarName
            End Get

            Set(value As String)
                m_EnvironmentVarName = value
                OnPropertyChanged("EnvironmentVarName")
            End Set
        End Property

        Private m_InsertFieldName As String
        Public Property InsertFieldName As String
            Get
                Return m_InsertFieldName
            End Get

            Set(value As String)
                m_InsertFieldName = value
                OnPropertyChanged("InsertFieldName")
            End Set
        End Property

        Private m_LookFor As String
        Public Property LookFor As String
            Get
                Return m_LookFor
            End Get

            Set(value As String)
                m_LookFor = value
                OnPropertyChanged("LookFor")
            End Set
        End Property

        Private m_Name As String
        Public Property Name As String
            Get
                Return m_Name
            End Get

            Set(value As String)
                m_Name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        ''' <summary>
        ''' Stored as Int32 like the other numeric options here. An unassigned value is 0, and any
        ''' integer, negative included, is accepted without checks.
        ''' </summary>
        Private m_StartFromLastExtractPoint As Int32
        Public Property StartFromLastExtractPoint As Int32
            Get
                Return m_StartFromLastExtractPoint
            End Get

            Set(value As Int32)
                m_StartFromLastExtractPoint = value
                OnPropertyChanged("StartFromLastExtractPoint")
            End Set
        End Property

        Private m_TrimBlanks As Int32
        Public Property TrimBlanks As Int32
            Get
                Return m_TrimBlanks
            End Get

            Set(value As Int32)
                m_TrimBlanks = value
                OnPropertyChanged("TrimBlanks")
            End Set
        End Property

        Private m_UntilEndOfLine As Int32
        Public Property UntilEndOfLine As Int32
            Get
                Return m_UntilEndOfLine
            End Get

            Set(value As Int32)
                m_UntilEndOfLine = value
                OnPropertyChanged("UntilEndOfLine")
            End Set
        End Property

        Private m_UntilAnyOfTheseChars As String
        Public Property UntilAnyOfTheseChars As String
            Get
                Return m_UntilAnyOfTheseChars
            End Get

            Set(value As String)
                m_UntilAnyOfTheseChars = value
                OnPropertyChanged("UntilAnyOfTheseChars")
            End Set
        End Property

        ''' <summary>
        ''' No range check: zero, negative or very large counts are stored as given and still raise
        ''' PropertyChanged.
        ''' </summary>
        Private m_UntilThisManyChars As Int32
        Public Property UntilThisManyChars As Int32
            Get
                Return m_UntilThisManyChars
            End Get

            Set(value As Int32)
                m_UntilThisManyChars = value
                OnPropertyChanged("UntilThisManyChars")
            End Set
        End Property

        Private m_DefaultValue As String
        Public Property DefaultValue As String
            Get
                Return m_DefaultValue
            End Get

            Set(value As String)
                m_DefaultValue = value
                OnPropertyChanged("DefaultValue")
            End Set
        End Property

        ''' <summary>
        ''' Setting IsNew through its non-notifying setter keeps IsDirty False, so a fresh field
        ''' reads as new and unchanged until a notifying property is assigned.
        ''' </summary>
        Public Sub New()
            IsNew = True
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The steps run in order: name check, then dirty flag, then event. The flag is therefore
        ''' already True when handlers run, and a rejected name changes neither.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(propertyName As String)
            If VerifyPropertyName(propertyName) Then
                m_IsDirty = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End Sub

        ''' <summary>
        ''' Looks the name up among this object's public instance properties via TypeDescriptor. A
        ''' literal such as "LookFr" yields Nothing, triggers Debug.Fail in Debug builds and returns
        ''' False; Release builds return False silently.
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
