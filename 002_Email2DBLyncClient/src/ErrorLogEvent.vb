''' <summary>
''' Describes one failure. LoginDialogViewModel fills in ErrorMessage, ErrorSection as Class.Method,
''' ErrorNumber 0 and the caught exception, then publishes the object through the event aggregator.
''' Setters store only changed values and raise no notifications, so readers see the last
''' assignment.
''' </summary>
Public Class ErrorLogEvent

#Region "Fields"

    Private m_ErrorMessage As String
    Private m_ErrorSection As String
    Private m_ErrorNumber As Integer
    Private m_ExceptionDetail As Object

#End Region

#Region "Properties"

    Public Property ErrorMessage As String
        Get
            Return m_ErrorMessage
        End Get
        Set(value As String)
            If Not m_ErrorMessage = value Then
                m_ErrorMessage = value
            End If
        End Set
    End Property

    Public Property ErrorSection As String
        Get
            Return m_ErrorSection
        End Get
        Set(value As String)
            If Not m_ErrorSection = value Then
                m_ErrorSection = value
            End If
        End Set
    End Property

    Public Property ErrorNumber As Integer
        Get
            Return m_ErrorNumber
        End Get
        Set(value As Integer)
            If Not m_ErrorNumber = value Then
                m_ErrorNumber = value
            End If
        End Set
    End Property

    Public Property ExceptionDetail As Object
        Get
            Return m_ExceptionDetail
        End Get
        Set(value As Object)
            ' Once a detail is held, a new value must not be Nothing because Equals is called on
            ' it; the first assignment skips that call.
            If m_ExceptionDetail IsNot Nothing Then
                If Not value.Equals(m_ExceptionDetail) Then
                    m_ExceptionDetail = value
                End If
            Else
                m_ExceptionDetail = value
            End If
        End Set
    End Property

#End Region

End Class
