' Declares a callback type that takes a list of Lync Contact objects.
Imports Microsoft.Lync.Model

Namespace Helpers
    Public Delegate Sub SearchResultDelegate(foundContacts As List(Of Contact))
End Namespace
