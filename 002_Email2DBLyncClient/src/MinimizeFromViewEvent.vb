''' <summary>
''' Pairs a Minimize flag with a UcView string. Both setters store only changed values and raise no
''' notifications, so a reader simply sees whatever was last assigned to each.
''' </summary>
Public Class MinimizeFromViewEvent

#Region "Fields"

    Private m_Minimize As Boolean
    Private m_UcView As String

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

    Public Property UcView As String
        Get
            Return m_UcView
        End Get
        Set(value As String)
            If Not m_UcView = value Then
                m_UcView = value
            End If
        End Set
    End Property

#End Region

End Class
