''' <summary>
''' Carries one Boolean DoUpdate flag; its setter skips equal values and notifies nothing, so it
''' behaves as plain assignment.
''' </summary>
Public Class UpdateCurrentSettingsForContactVmEvent

#Region "Fields"

    Private m_DoUpdate As Boolean

#End Region

#Region "Properties"

    Public Property DoUpdate As Boolean
        Get
            Return m_DoUpdate
        End Get
        Set(value As Boolean)
            If Not m_DoUpdate = value Then
                m_DoUpdate = value
            End If
        End Set
    End Property

#End Region

End Class
