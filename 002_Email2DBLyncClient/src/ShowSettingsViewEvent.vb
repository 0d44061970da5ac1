''' <summary>
''' Carries one Boolean ShowSettings flag; its setter skips equal values and notifies nothing, so it
''' behaves as plain assignment.
''' </summary>
Public Class ShowSettingsViewEvent

#Region "Fields"

    Private m_ShowSettings As Boolean

#End Region

#Region "Properties"

    Public Property ShowSettings As Boolean
        Get
            Return m_ShowSettings
        End Get
        Set(value As Boolean)
            If Not m_ShowSettings = value Then
                m_ShowSettings = value
            End If
        End Set
    End Property

#End Region

End Class
