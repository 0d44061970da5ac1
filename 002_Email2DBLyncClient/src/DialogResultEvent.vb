''' <summary>
''' Holds a single Boolean dialog result; the setter's inequality check raises no notification, so
''' it acts as plain assignment.
''' </summary>
Public Class DialogResultEvent

#Region "Fields"

    Private m_TheDialogResult As Boolean

#End Region

#Region "Properties"

    Public Property TheDialogResult As Boolean
        Get
            Return m_TheDialogResult
        End Get
        Set(value As Boolean)
            If Not m_TheDialogResult = value Then
                m_TheDialogResult = value
            End If
        End Set
    End Property

#End Region

End Class
