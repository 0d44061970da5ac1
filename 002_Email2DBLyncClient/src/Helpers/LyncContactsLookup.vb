Imports Microsoft.Lync.Model

Namespace Helpers
    Partial Public Class LyncContactsHelper
        ''' <summary>
        ''' Completes the BeginLookup of SearchForGrouporContact: a contact found becomes SingleContact.
        ''' </summary>
        Private Sub m_lyncClient_ContactManager_ContactLookupComplete(ByVal ar As IAsyncResult)
            Try
                ' A result that is not a Contact leaves m_FoundSingleContact as it was, but
                ' HasFound is still set to True below.
                Dim found As Contact = TryCast(m_lyncClient.ContactManager.EndLookup(ar), Contact)
                If found IsNot Nothing Then Me.m_FoundSingleContact = found
                Me.HasFound = True
            Catch ex As LyncClientException
                ' Only LyncClientException is caught. In that case HasFound is not set, and the
                ' message and exception are passed to OnSearchFailed.
                OnSearchFailed(New SearchFailedEventArgs With {.ErrorMessage = ex.Message, .ErrorException = ex})
            End Try
        End Sub
    End Class
End Namespace
