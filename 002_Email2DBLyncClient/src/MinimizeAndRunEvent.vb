''' <summary>
''' Carries one Boolean Minimize flag; equal values are skipped, but as nothing is notified the
''' effect matches plain assignment.
''' </summary>
Public Class MinimizeAndRunEvent

#Region "Fields"

    Private m_Minimize As Boolean

#End Region

#Region "Properties"

    Public Property Minimize As Boolean
        Get
            Return m_Minimize
        End Get
        Set(value As Boolean)
            If Not m_Minimize = value Then
                m_Minimize = value
            End If
        End Set
    End Property

#End Region

End Class
