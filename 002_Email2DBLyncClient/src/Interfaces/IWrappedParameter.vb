Namespace Interfaces
    ''' <summary>
    ''' A value handed to a view model action through a wrapper (PasswordBoxHelper gives the password box text).
    ''' </summary>
    Public Interface IWrappedParameter(Of T)
        ReadOnly Property Value As T
    End Interface
End Namespace
