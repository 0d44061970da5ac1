''' <summary>
''' Carries one StatusText string; the setter skips equal values and raises no notification, so it
''' behaves as plain assignment.
''' </summary>
Public Class StatusTextEvent

#Region "Fields"

    Private m_StatusText As String

#End Region

#Region "Properties"

    Public Property StatusText As String
        Get
            Return m_StatusText
        End Get
        Set(value As String)
            If Not m_StatusText = value Then
                m_StatusText = value
                
            End If
        End Set
    End Property

#End Region

End Class
