Namespace Helpers
''' <summary>
''' eventargs for events from the interaction related to messages
''' </summary>
''' <remarks></remarks>
Public Class ConversationFailedEventArgs
    Inherits EventArgs
    Property ErrorMessage As String
    ''' <summary>
    ''' Typed as Object, so handlers must cast it before using it as an exception.
    ''' </summary>
    Property ErrorException As Object
End Class

End Namespace
