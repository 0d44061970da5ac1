' Looks up contacts through the Lync client's ContactManager, either gathering many matches into a
' shared list or picking out one matching contact. Each public search starts an asynchronous
' search and blocks on its wait handle. The callback then stores its result and sets HasFound,
' while the caller spins on that flag until it is set or 60 seconds pass. Failures on either side
' are wrapped in SearchFailedEventArgs and raised through SearchFailed. Progress lines go to a
' debug log file that is written only when the process was started with -debuglog.
Imports System.Windows.Threading
Imports Microsoft.Lync.Model
Imports System.Windows

Namespace Helpers
Partial Public Class LyncContactsHelper
    Implements IDisposable
    ''' <summary>
    ''' Raised once at the end of SearchForAllContacts, passing the same list object that the
    ''' callbacks append to.
    ''' </summary>
    Public Event SearchChangedEvent As SearchResultDelegate
    ''' <summary>
    ''' Set only by SearchForASingularPerson's callback. It keeps its previous value when a search
    ''' finds zero matches or more than one.
    ''' </summary>
    Public Property SingleContact As Contact
        Get
            Return m_FoundSingleContact
        End Get
        Set(ByVal value As Contact)
            m_FoundSingleContact = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this swaps the list that SearchResultsCallback appends to, so later searches add to
    ''' the new list.
    ''' </summary>
    Public Property Contacts As List(Of Contact)
        Get
            Return m_FoundContacts
        End Get
        Set(ByVal value As List(Of Contact))
            m_FoundContacts = value
        End Set
    End Property
    Private Property Client As Microsoft.Lync.Model.LyncClient
        Get
            Return m_lyncClient
        End Get
        Set(ByVal value As Microsoft.Lync.Model.LyncClient)
            m_lyncClient = value
        End Set
    End Property
    ''' <summary>
    ''' The 26 single-letter search terms that SearchForAllContacts sweeps through, one search per
    ''' letter.
    ''' </summary>
    Private Shared Alphabet As Char() = "ABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray
    ''' <summary>
    ''' Used directly as the For counter in SearchForAllContacts.
    ''' </summary>
    Dim indexChar As Integer = 0
    Private LoopExitTimer As DispatcherTimer
    ''' <summary>
    ''' Handshake flag between a waiting method and its callback: the waiting method clears it, then
    ''' a callback, a timeout or the timer tick sets it.
    ''' </summary>
    Private HasFound As Boolean = False
    Private m_FoundSingleContact As Contact
    ''' <summary>
    ''' The initializer makes the list exist even when the constructor exits early on a Nothing
    ''' client.
    ''' </summary>
    Private m_FoundContacts As List(Of Contact) = New List(Of Contact)

    Private m_lyncClient As Microsoft.Lync.Model.LyncClient
    ''' <summary>
    ''' Forces HasFound to True so any waiting loop ends, then disables the timer so it fires once
    ''' per enabling.
    ''' </summary>
    Private Sub LoopExitTimer_Tick(sender As Object, e As EventArgs)
        Me.HasFound = True
        Me.LoopExitTimer.Stop()
        Me.LoopExitTimer.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Runs one collecting search per letter, waiting for each letter's callback before moving on,
    ''' then reports the whole list through SearchChangedEvent.
    ''' </summary>
    Public Sub SearchForAllContacts(ByVal AddressBook As String)
        ' Captured once before the loop, so the 60-second limit counts from the start of the whole
        ' sweep, not from each letter. If letters A to F take 61 seconds together, every later
        ' letter whose callback has not yet set HasFound times out on the first pass.
        Dim timestart As Double = Microsoft.VisualBasic.Timer()
        For indexChar = 0 To LyncContactsHelper.Alphabet.Length - 1
            ' Cleared before each search so a True left over from the previous letter does not end
            ' this letter's wait at once.
            Me.HasFound = False
            Me.WriteToLogFile("Searching for contacts with '" & LyncContactsHelper.Alphabet(indexChar).ToString & "'")
            Me.SearchForPerson(LyncContactsHelper.Alphabet(indexChar).ToString, AddressBook)

            ' A callback that gets Nothing back or catches an exception returns without setting
            ' HasFound. In that case only the time check ends this loop.
            While Me.HasFound = False
                If Microsoft.VisualBasic.Timer() - timestart > 60 Then
                    Me.WriteToLogFile("Search for contacts with '" & LyncContactsHelper.Alphabet(indexChar).ToString & "' Timed out")
                    Me.HasFound = True
                End If
            End While
        Next
        Me.WriteToLogFile("Found " & Me.m_FoundContacts.Count & " contacts.")
        ' This class never clears the list after construction, so a second sweep adds to the first
        ' sweep's contacts.
        RaiseEvent SearchChangedEvent(m_FoundContacts)
    End Sub

    ''' <summary>
    ''' Does nothing unless the client is signed in. With LookupFirst it hands the name to
    ''' ContactManager.BeginLookup. Otherwise it runs one collecting search that appends to
    ''' Contacts, without waiting on HasFound or raising SearchChangedEvent.
    ''' </summary>
    Public Sub SearchForGrouporContact(ByVal SearchName As String, ByVal AddressBook As String, ByVal LookupFirst As Boolean)
        If m_lyncClient.State <> ClientState.SignedIn Then Return
        If LookupFirst Then
            m_lyncClient.ContactManager.BeginLookup(SearchName, AddressOf Me.m_lyncClient_ContactManager_ContactLookupComplete, Nothing)
        Else

            SearchForPerson(SearchName, AddressBook)
        End If
    End Sub

    Public Sub SearchForASingularPerson(ByVal SearchName As String, ByVal AddressBook As String)
        Dim timestart As Double = Microsoft.VisualBasic.Timer()
        Dim result As IAsyncResult
        ' -1 marks "no provider chosen" and survives only for "none". The comparisons are exact
        ' string matches, so any other value, including an empty string, selects Default.
        Dim SearchProvider As Microsoft.Lync.Model.SearchProviders = CType(-1, Microsoft.Lync.Model.SearchProviders)
        If AddressBook = "ucs" Then
            SearchProvider = Microsoft.Lync.Model.SearchProviders.ServerAddressBook
        ElseIf AddressBook = "gal" Then
            SearchProvider = Microsoft.Lync.Model.SearchProviders.Directory
        ElseIf AddressBook = "none" Then
            'do nothing
        Else
            SearchProvider = Microsoft.Lync.Model.SearchProviders.Default
        End If

        Try
            Me.HasFound = False
            Me.WriteToLogFile("Searching for self contact '" & SearchName & "'")
            ' The -1 marker selects the BeginSearch overload that takes no provider, search fields
            ' or result limit.
            If SearchProvider = -1 Then
                result = m_lyncClient.ContactManager.BeginSearch(SearchName, AddressOf SearchSingularResultsCallback, SearchName)
            Else
                ' Searches display names only and caps the results at 100; the name is passed as
                ' the async state for the callback.
                result = m_lyncClient.ContactManager.BeginSearch(SearchName, SearchProvider, SearchFields.DisplayName, SearchOptions.Default, 100, AddressOf SearchSingularResultsCallback, SearchName)
            End If
            ' WaitOne tracks only the completion of the search. The result is stored by the
            ' callback, which is why HasFound is still polled below.
            result.AsyncWaitHandle.WaitOne()

            While Me.HasFound = False
                If Microsoft.VisualBasic.Timer() - timestart > 60 Then
                    Me.WriteToLogFile("Self contact search timeout")
                    Me.HasFound = True
                End If
            End While
        Catch era As TimeoutException
            Dim aone As String = era.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = era
            OnSearchFailed(failed)
        Catch ers As SearchException
            Dim aone As String = ers.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = ers
            OnSearchFailed(failed)
        Catch erc As LyncClientException
            Dim aone As String = erc.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = erc
            OnSearchFailed(failed)
        End Try
    End Sub
    ''' <summary>
    ''' Completion handler for SearchForASingularPerson; it stores a contact only when the search is
    ''' unambiguous.
    ''' </summary>
    Private Sub SearchSingularResultsCallback(ByVal ar As IAsyncResult)
        Dim foundResults As SearchResults = Nothing
        Dim searchName As String = TryCast(ar.AsyncState, String)
        Try
            foundResults = m_lyncClient.ContactManager.EndSearch(ar)
            If foundResults Is Nothing Then Return
            If foundResults.AllResults.Count = 0 Then
                'no results
                Me.HasFound = True
                Return
            End If
            ' Exactly one result is required: two matches for the same name still set HasFound but
            ' leave m_FoundSingleContact unchanged. A lone result that is not a Contact is also
            ' skipped.
            If foundResults.AllResults.Count = 1 Then
                For Each result In foundResults.AllResults
                    'we have the person, so lets get off out of here
                    If TypeOf result.Result Is Contact Then
                        Dim personContact As Contact = TryCast(result.Result, Contact)
                        Me.m_FoundSingleContact = personContact
                        Exit For
                    End If
                Next
            End If
            Me.HasFound = True
        Catch era As TimeoutException
            Dim aone As String = era.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = era
            OnSearchFailed(failed)
        Catch ers As SearchException
            Dim aone As String = ers.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = ers
            OnSearchFailed(failed)
        Catch erc As LyncClientException
            Dim aone As String = erc.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = erc
            OnSearchFailed(failed)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same provider mapping as SearchForASingularPerson but allows 300 results and uses
    ''' the collecting callback. It does not touch HasFound; the caller clears it beforehand and
    ''' waits on it afterwards.
    ''' </summary>
    Private Sub SearchForPerson(ByVal SearchName As String, ByVal AddressBook As String)
        Dim result As IAsyncResult
        Dim SearchProvider As Microsoft.Lync.Model.SearchProviders = CType(-1, Microsoft.Lync.Model.SearchProviders)
        If AddressBook = "ucs" Then
            SearchProvider = Microsoft.Lync.Model.SearchProviders.ServerAddressBook
        ElseIf AddressBook = "gal" Then
            SearchProvider = Microsoft.Lync.Model.SearchProviders.Directory
        ElseIf AddressBook = "none" Then
            'do nothing
        Else
            SearchProvider = Microsoft.Lync.Model.SearchProviders.Default
        End If


        Try
            If SearchProvider = -1 Then
                result = m_lyncClient.ContactManager.BeginSearch(SearchName, AddressOf SearchResultsCallback, SearchName)
            Else
                result = m_lyncClient.ContactManager.BeginSearch(SearchName, SearchProvider, SearchFields.DisplayName, SearchOptions.Default, 300, AddressOf SearchResultsCallback, SearchName)
            End If
            result.AsyncWaitHandle.WaitOne()
        Catch era As TimeoutException
            Dim aone As String = era.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = era
            OnSearchFailed(failed)
        Catch ers As SearchException
            Dim aone As String = ers.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = ers
            OnSearchFailed(failed)
        Catch erc As LyncClientException
            Dim aone As String = erc.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = erc
            OnSearchFailed(failed)
        End Try
    End Sub
    Private Sub SearchResultsCallback(ByVal ar As IAsyncResult)
        Dim foundResults As SearchResults = Nothing
        Dim searchName As String = TryCast(ar.AsyncState, String)
        Try
            foundResults = m_lyncClient.ContactManager.EndSearch(ar)
            If foundResults Is Nothing Then Return
            If foundResults.AllResults.Count = 0 Then
                'no results
                Me.HasFound = True
                Return
            End If
            ' The text in this message comes from searchName, the text that was searched for. The
            ' word "contact" is used only when there is exactly one result, e.g. "Found 1 contact
            ' with 'A'".
            Me.WriteToLogFile("Found " & (foundResults.AllResults.Count).ToString & IIf(foundResults.AllResults.Count > 0 And foundResults.AllResults.Count = 1, " contact ", " contacts ") & "with '" & searchName & "'")
            ' Only Contact results are appended, and other result types are skipped. Add makes no
            ' duplicate check, so a contact matching several letters appears once per letter.
            For Each result In foundResults.AllResults
                If TypeOf result.Result Is Contact Then
                    Dim personContact As Contact = TryCast(result.Result, Contact)
                    Me.m_FoundContacts.Add(personContact)
                End If
            Next
            Me.HasFound = True
        Catch era As TimeoutException
            Dim aone As String = era.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = era
            OnSearchFailed(failed)
        Catch ers As SearchException
            Dim aone As String = ers.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = ers
            OnSearchFailed(failed)
        Catch erc As LyncClientException
            Dim aone As String = erc.Message
            Dim failed As New SearchFailedEventArgs
            failed.ErrorMessage = aone
            failed.ErrorException = erc
            OnSearchFailed(failed)
        End Try
    End Sub

    ''' <summary>
    ''' Error log: enabled by default and disabled by a -errlogoff argument in any letter case,
    ''' since each argument is lowercased before matching.
    ''' </summary>
    Private Sub WriteToFile(ByVal errString As String)
        Dim logFileEnabled As Boolean = True
        Dim logFilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient"
        Dim i As Integer
        Dim logFile As String = logFilePath & "\Email2DBLyncClientErrorLog.log"
        Dim LogFileStream As System.IO.FileStream = Nothing
        Dim LogFileWriter As System.IO.StreamWriter = Nothing
        logFileEnabled = True

        Dim allArgs() As String
        allArgs = Environment.GetCommandLineArgs()
        If allArgs.Length > 0 Then
            ' Every argument position is checked, including the first element that
            ' GetCommandLineArgs returns.
            For i = 0 To UBound(allArgs)
                Select Case allArgs(i).ToLower
                    Case "-errlogoff"
                        logFileEnabled = False
                End Select
            Next
        End If

        If logFileEnabled = False Then
            'Do Nothing
        Else
            Try
                If Not System.IO.Directory.Exists(logFilePath) Then
                    System.IO.Directory.CreateDirectory(logFilePath)
                End If

                If System.IO.File.Exists(logFile) = True Then
                    ' Resetting the attributes to Normal clears a read-only flag, so opening the
                    ' file for append does not fail on it.
                    System.IO.File.SetAttributes(logFile, IO.FileAttributes.Normal)
                    LogFileStream = New System.IO.FileStream(logFile, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                    LogFileWriter = New System.IO.StreamWriter(LogFileStream)
                    ' Each line starts with the UTC time in day/month/year order, then " - ", then
                    ' the message.
                    LogFileWriter.WriteLine(DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                    LogFileWriter.Flush()
                    LogFileWriter.Close()
                    LogFileStream.Close()
                Else
                    ' When the file is absent, this StreamWriter constructor creates it.
                    LogFileWriter = New System.IO.StreamWriter(logFile)
                    LogFileWriter.WriteLine(DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                    LogFileWriter.Flush()
                    LogFileWriter.Close()
                End If

            Catch ex As Exception
                ' Any failure, such as being unable to create the folder or open the file, is
                ' shown as a warning box and not rethrown, so logging never aborts a search.
                MessageBox.Show("Unable to add entry to 'Email2DBLyncClientLog.log'", "Write To Log Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Finally
                ' Closes the writer and stream again in case the write failed before the explicit
                ' Close; a second Close on these types has no effect.
                If LogFileWriter IsNot Nothing Then LogFileWriter.Close()
                If LogFileStream IsNot Nothing Then LogFileStream.Close()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Debug log used for search progress: disabled unless a -debuglog argument is present in any
    ''' letter case. It writes to a separate file in the same folder.
    ''' </summary>
    Private Sub WriteToLogFile(ByVal errString As String)
        Dim logFileEnabled As Boolean = False
        Dim logFilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient"
        Dim i As Integer
        Dim logFile As String = logFilePath & "\Email2DBLyncClientLog.log"
        Dim LogFileStream As System.IO.FileStream = Nothing
        Dim LogFileWriter As System.IO.StreamWriter = Nothing

        Dim allArgs() As String
        allArgs = Environment.GetCommandLineArgs()
        If allArgs.Length > 0 Then
            For i = 0 To UBound(allArgs)
                Select Case allArgs(i).ToLower
                    Case "-debuglog"
                        logFileEnabled = True
                End Select
            Next
        End If

        If logFileEnabled = False Then
            'Do Nothing
        Else
            Try
                If Not System.IO.Directory.Exists(logFilePath) Then
                    System.IO.Directory.CreateDirectory(logFilePath)
                End If

                If System.IO.File.Exists(logFile) = True Then
                    System.IO.File.SetAttributes(logFile, IO.FileAttributes.Normal)
                    LogFileStream = New System.IO.FileStream(logFile, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                    LogFileWriter = New System.IO.StreamWriter(LogFileStream)
                    LogFileWriter.WriteLine(DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                    LogFileWriter.Flush()
                    LogFileWriter.Close()
                    LogFileStream.Close()
                Else
                    LogFileWriter = New System.IO.StreamWriter(logFile)
                    LogFileWriter.WriteLine(DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                    LogFileWriter.Flush()
                    LogFileWriter.Close()
                End If

            Catch ex As Exception
                MessageBox.Show("Unable to add entry to 'Email2DBLyncClientErrorLog.log'", "Write To Error Log Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Finally
                If LogFileWriter IsNot Nothing Then LogFileWriter.Close()
                If LogFileStream IsNot Nothing Then LogFileStream.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A Nothing client makes the constructor return before anything is set, leaving Client and
    ''' LoopExitTimer as Nothing. Every search method reads m_lyncClient, so they need a client
    ''' passed here.
    ''' </summary>
    Public Sub New(ByVal lyncClient As Microsoft.Lync.Model.Client)
        If lyncClient Is Nothing Then Exit Sub

        Me.Client = lyncClient
        Me.m_FoundContacts = New List(Of Contact)
        Me.LoopExitTimer = New DispatcherTimer
        AddHandler LoopExitTimer.Tick, AddressOf LoopExitTimer_Tick
        LoopExitTimer.IsEnabled = False
        ' TimeSpan(days, hours, minutes, seconds) gives a one-minute interval, the same span as
        ' the 60-second loop limits. The timer is created disabled.
        LoopExitTimer.Interval = New TimeSpan(0, 0, 1, 0)

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'NOTHING TO CLEAN UP
    End Sub
    Public Event SearchFailed As SearchFailedEventHandler
    Delegate Sub SearchFailedEventHandler(ByVal Sender As Object, ByVal e As SearchFailedEventArgs)
    ''' <summary>
    ''' Single point through which every caught search error reaches SearchFailed listeners. Being
    ''' Overridable, a derived class can act on failures before raising the event, or instead of
    ''' raising it.
    ''' </summary>
    Protected Overridable Sub OnSearchFailed(e As SearchFailedEventArgs)
        RaiseEvent SearchFailed(Me, e)
    End Sub
End Class

''' <summary>
''' Carries a search failure to SearchFailed handlers. ErrorException is typed Object, so handlers
''' cast it; in the shown code it holds the caught TimeoutException, SearchException or
''' LyncClientException, and ErrorMessage holds that exception's Message.
''' </summary>
Public Class SearchFailedEventArgs
    Inherits EventArgs
    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property
    Public Property ErrorException As Object
        Get
            Return _ErrorException
        End Get
        Set(ByVal value As Object)
            _ErrorException = value
        End Set
    End Property
    Private _ErrorMessage As String
    Private _ErrorException As Object
End Class
End Namespace
