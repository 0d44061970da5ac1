' Shows the signed-in Lync user and their contacts to a WPF view, turns presence changes into MIME
' messages posted to an Email2DBCore web service, and can poll that server for messages to deliver
' as Lync conversations. The constructor loads the user's own details and subscribes to their
' presence changes. StartUserStatusMonitoring then searches contacts on a BackgroundWorker; its
' completion hooks each contact and snapshots their activities so later reports can show the old
' and new activity. StartMessageProcessing and MinimizeAndRun create the conversation helper and
' the poll timer that drive PollTimer_Tick. Two test commands exercise each path and share IsBusy,
' the wait cursor and CanExecute re-queries.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Chilkat
Imports Microsoft.Lync.Model.Conversation
Imports Email2DBCore
Imports Microsoft.Lync.Model
Imports System.Xml
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Input
Imports Caliburn.Micro
Imports Email2DBLyncClient.Models
Imports Lync = Microsoft.Lync.Model
Imports Email2DBLyncClient.Helpers
Imports System.Windows.Media.Imaging

Namespace UserControls.ViewModels
    ''' <summary>
    ''' Inherits Caliburn's PropertyChangedBase, so NotifyOfPropertyChange refreshes bindings. Only
    ''' IsBusy, IsOk, Monitoring, MessageProcessing, SelfContact, UserContacts and HistoricContacts
    ''' raise notifications. The configuration properties (account, trigger, addresses and poll
    ''' interval) store their values without notifying, so a view showing them is not refreshed when
    ''' they change.
    ''' </summary>
    Public Class ContactsViewModel
        Inherits PropertyChangedBase

#Region "Declarations"
        'Private Variables
        Private m_IsTestMsg As Boolean = False
        ''' <summary>
        ''' IsBusy disables both test commands through their CanExecute functions. The IsBusy setter
        ''' keeps IsOk as its inverse, so the two are never set independently by the code here.
        ''' </summary>
        Private m_IsBusy As Boolean
        Private m_IsOk As Boolean
        ''' <summary>
        ''' Monitoring gates whether either ContactInformationChanged handler reports anything and
        ''' whether the monitoring test command is enabled. MessageProcessing does the same for the
        ''' poll timer, the conversation helper and the message test command.
        ''' </summary>
        Private m_Monitoring As Boolean
        Private m_MessageProcessing As Boolean
        ''' <summary>
        ''' The account and trigger identifiers passed to AddMessage for every presence report. A
        ''' report is posted only when both are non-empty; a Nothing value also fails that check
        ''' because VB string comparison treats Nothing as an empty string.
        ''' </summary>
        Private m_Em2DbAccount As String
        Private m_Em2DbTrigger As String
        ''' <summary>
        ''' When non-empty, every report is addressed to this address with a blank display name.
        ''' Otherwise reports go to the signed-in user's own display name and primary email.
        ''' </summary>
        Private m_ReportEmailAddress As String
        ''' <summary>
        ''' When non-empty, this address is used verbatim as the From of every report. Otherwise
        ''' From is built as "DisplayName &lt;PrimaryEmail&gt;" from the contact whose presence
        ''' changed.
        ''' </summary>
        Private m_GlobalFromEmailAddress As String
        ''' <summary>
        ''' Poll interval in whole seconds, fed to TimeSpan(0, 0, PollInterval). It is also echoed
        ''' in the message-test status text, and PollTimer_Tick restores the interval to this value
        ''' whenever a real message arrives.
        ''' </summary>
        Private m_PollInterval As Integer
        ''' <summary>
        ''' Counts consecutive "No Messages" replies since the last real message. PollTimer_Tick
        ''' compares it with 10 and 20 to lengthen the interval, and resets it to 0 on any other
        ''' reply.
        ''' </summary>
        Private m_PollCount As Integer
        ''' <summary>
        ''' While True, both ContactInformationChanged handlers return at once. DoContactsSearch
        ''' sets it before a global search, so change events raised while contacts load are ignored.
        ''' RunWorkerCompleted clears it on both the cancelled and the successful path.
        ''' </summary>
        Private m_SuppressEvents As Boolean
        Private m_Tooltips As Tooltips

        Private m_LocalClient As Lync.Client
        Private m_ContactItem As ContactItem
        Private m_UserContacts As List(Of ContactItem)
        ''' <summary>
        ''' A snapshot of cloned UserContacts items that acts as the "previous" activity for each
        ''' contact. Clones are used because LocateContactItemForUpdate updates UserContacts items
        ''' in place, which would otherwise change the snapshot too.
        ''' </summary>
        Private m_HistoricContacts As List(Of ContactItem)
        Private m_SelfContact As ContactItem
        Private m_LyncBgWorker As BackgroundWorker
        ''' <summary>
        ''' The user's availability read before the first stage of the monitoring test. The timer
        ''' tick republishes it, so the test ends with the user back in their starting state.
        ''' </summary>
        Private m_OriginalAvailability As Lync.ContactAvailability
        Private m_Accounts As List(Of Email2DBCore.Email2DB.clsAccount)
        ''' <summary>
        ''' Declared WithEvents so the Handles clause on m_Conversation_ConversationFailed is wired
        ''' when a helper is assigned. Only StartMessageProcessing assigns it, so it stays Nothing
        ''' while message processing is off.
        ''' </summary>
        Private WithEvents m_Conversation As LyncConversationHelper
        Private WithEvents m_ContactSearch As LyncContactsHelper
        Private m_EventAgg As IEventAggregator
        ''' <summary>
        ''' Created by MinimizeAndRun for normal polling and again by DoMessageTest for a test, with
        ''' PollTimer_Tick attached each time. A DispatcherTimer ticks on the UI thread, so its
        ''' handler can change the cursor and its own Interval directly.
        ''' </summary>
        Private PollTimer As DispatcherTimer
        Private DoMonitorTestStateTimer As DispatcherTimer
        ''' <summary>
        ''' One Chilkat Mime object reused by every poll tick through LoadMime. The constructor
        ''' replaces this instance and unlocks it before any tick can run.
        ''' </summary>
        Private MimeMsg As New Mime
#End Region
#Region "Properties"
        ''' <summary>
        ''' Changing IsBusy also flips IsOk to the opposite value. For example, setting IsBusy to
        ''' True makes IsOk False and raises "IsOk" before "IsBusy". Assigning the current value
        ''' does nothing and raises no notification.
        ''' </summary>
        Public Property IsBusy As Boolean
            Get
                Return m_IsBusy
            End Get
            Set(value As Boolean)
                If value <> m_IsBusy Then
                    m_IsBusy = value
                    If m_IsBusy Then
                        IsOk = False
                    Else
                        IsOk = True
                    End If
                    NotifyOfPropertyChange("IsBusy")
                End If
            End Set
        End Property
        Public Property IsOk As Boolean
            Get
                Return m_IsOk
            End Get
            Set(value As Boolean)
                If value <> m_IsOk Then
                    m_IsOk = value
                    NotifyOfPropertyChange("IsOk")
                End If
            End Set
        End Property
        Public Property Monitoring As Boolean
            Get
                Return m_Monitoring
            End Get
            Set(value As Boolean)
                If value <> m_Monitoring Then
                    m_Monitoring = value
                    NotifyOfPropertyChange("Monitoring")
                End If
            End Set
        End Property
        Public Property MessageProcessing As Boolean
            Get
                Return m_MessageProcessing
            End Get
            Set(value As Boolean)
                If value <> m_MessageProcessing Then
                    m_MessageProcessing = value
                    NotifyOfPropertyChange("MessageProcessing")
                End If
            End Set
        End Property
        ''' <summary>
        ''' The setter stores the value when it differs from the current one, or when the current
        ''' value is Nothing or empty and the new one is not Nothing; And binds tighter than Or.
        ''' Trace: current Nothing, new "" gives "" &lt;&gt; Nothing as False, then Nothing =
        ''' Nothing as True and "" not Nothing as True, so "" is stored. The same rule applies to
        ''' the trigger and both address properties, and none of them notifies.
        ''' </summary>
        Public Property Em2DbAccount As String
            Get
                Return m_Em2DbAccount
            End Get
            Set(value As String)
                If (value <> m_Em2DbAccount) Or (m_Em2DbAccount = Nothing) And (Not value Is Nothing) Then
                    m_Em2DbAccount = value
                End If
            End Set
        End Property
        Public Property Em2DbTrigger As String
            Get
                Return m_Em2DbTrigger
            End Get
            Set(value As String)
                If (value <> m_Em2DbTrigger) Or (m_Em2DbTrigger = Nothing) And (Not value Is Nothing) Then
                    m_Em2DbTrigger = value
                End If
            End Set
        End Property
        Public Property ReportEmailAddress As String
            Get
                Return m_ReportEmailAddress
            End Get
            Set(value As String)
                If (value <> m_ReportEmailAddress) Or (m_ReportEmailAddress = Nothing) And (Not value Is Nothing) Then
                    m_ReportEmailAddress = value
                End If
            End Set
        End Property
        Public Property GlobalFromEmailAddress As String
            Get
                Return m_GlobalFromEmailAddress
            End Get
            Set(value As String)
                If (value <> m_GlobalFromEmailAddress) Or (m_GlobalFromEmailAddress = Nothing) And (Not value Is Nothing) Then
                    m_GlobalFromEmailAddress = value
                End If
            End Set
        End Property
        Public Property PollInterval As Integer
            Get
                Return m_PollInterval
            End Get
            Set(value As Integer)
                If value <> m_PollInterval Then
                    m_PollInterval = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' The comparison calls ContactItem.Equals on the incoming item, so the notification fires
        ''' only when that Equals reports a difference. The same pattern guards UserContacts and
        ''' HistoricContacts.
        ''' </summary>
        Public Property SelfContact() As ContactItem
            Get
                Return m_SelfContact
            End Get
            Set(value As ContactItem)
                If Not value.Equals(m_SelfContact) Then
                    m_SelfContact = value
                    NotifyOfPropertyChange("SelfContact")
                End If
            End Set
        End Property
        Public Property UserContacts() As List(Of ContactItem)
            Get
                Return m_UserContacts
            End Get
            Set(value As List(Of ContactItem))
                If Not value.Equals(m_UserContacts) Then
                    m_UserContacts = value
                    NotifyOfPropertyChange("UserContacts")
                End If
            End Set
        End Property
        Public Property HistoricContacts() As List(Of ContactItem)
            Get
                Return m_HistoricContacts
            End Get
            Set(value As List(Of ContactItem))
                If Not value.Equals(m_HistoricContacts) Then
                    m_HistoricContacts = value
                    NotifyOfPropertyChange("HistoricContacts")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Stores the value when no Tooltips object is held yet, or when Equals reports a different
        ''' one. Every caption read in this class falls back to an English default when Tooltips, or
        ''' the caption itself, is Nothing or empty.
        ''' </summary>
        Public Property Tooltips() As Tooltips
            Get
                Return m_Tooltips
            End Get
            Set(value As Tooltips)
                If Not m_Tooltips Is Nothing Then
                    If Not m_Tooltips.Equals(value) Then
                        m_Tooltips = value
                    End If
                Else
                    m_Tooltips = value
                End If
            End Set
        End Property
        Private Property SuppressEvents As Boolean
            Get
                Return m_SuppressEvents
            End Get
            Set(value As Boolean)
                If value <> m_SuppressEvents Then
                    m_SuppressEvents = value
                End If
            End Set
        End Property
        Private Property PollCount As Integer
            Get
                Return m_PollCount
            End Get
            Set(value As Integer)
                If value <> m_PollCount Then
                    m_PollCount = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' These private setters call Equals on the new value before storing it, the same pattern
        ''' as the public reference-typed properties above.
        ''' </summary>
        Private Property LyncBgWorker() As BackgroundWorker
            Get
                Return m_LyncBgWorker
            End Get
            Set(value As BackgroundWorker)
                If Not value.Equals(m_LyncBgWorker) Then
                    m_LyncBgWorker = value
                End If
            End Set
        End Property
        Private Property LocalClient() As Lync.Client
            Get
                Return m_LocalClient
            End Get
            Set(value As Lync.Client)
                If Not value.Equals(m_LocalClient) Then
                    m_LocalClient = value
                End If
            End Set
        End Property
        Private Property ContactItem() As ContactItem
            Get
                Return m_ContactItem
            End Get
            Set(value As ContactItem)
                If Not value.Equals(m_ContactItem) Then
                    m_ContactItem = value
                End If
            End Set
        End Property
        Private Property ContactSearch() As LyncContactsHelper
            Get
                Return m_ContactSearch
            End Get
            Set(value As LyncContactsHelper)
                If Not value.Equals(m_ContactSearch) Then
                    m_ContactSearch = value
                End If
            End Set
        End Property
        Private Property Conversation() As LyncConversationHelper
            Get
                Return m_Conversation
            End Get
            Set(value As LyncConversationHelper)
                If Not value.Equals(m_Conversation) Then
                    m_Conversation = value
                End If
            End Set
        End Property
        Private Property Accounts As List(Of Email2DBCore.Email2DB.clsAccount)
            Get
                Return m_Accounts
            End Get
            Set(value As List(Of Email2DBCore.Email2DB.clsAccount))
                If Not value.Equals(m_Accounts) Then
                    m_Accounts = value
                End If
            End Set
        End Property
#End Region
#Region "Constructor"
        ''' <summary>
        ''' The order of steps matters. Worker and placeholder items come first, then the event
        ''' subscriptions, then the self lookup, which reads SelfContact, and the GAL search. The
        ''' Chilkat Mime object, the empty contact lists and the commands come last. The optional
        ''' Tooltips argument may be Nothing; every caption lookup falls back to defaults.
        ''' </summary>
        Public Sub New(lyncClient As Lync.Client, eventAgg As IEventAggregator, Optional ByRef TooltipObj As Tooltips = Nothing)
            ' SelfContact must already hold an item before the self lookup, because
            ' LocateContactItemForUpdate's self path reads SelfContact.Activity and
            ' SelfContact.ActivityId to fill LastActivity.
            LyncBgWorker = New BackgroundWorker
            SelfContact = New ContactItem
            ContactItem = New ContactItem

            LocalClient = lyncClient
            ContactSearch = New LyncContactsHelper(lyncClient)
            ' The aggregator carries every ErrorLogEvent, StatusTextEvent and MinimizeAndRunEvent
            ' this class publishes. The view model also subscribes itself to it.
            m_EventAgg = eventAgg
            m_EventAgg.Subscribe(Me)
            Tooltips = TooltipObj

            LyncBgWorker.WorkerReportsProgress = True
            LyncBgWorker.WorkerSupportsCancellation = True

            ' Removing before adding leaves exactly one subscription even if the handler were
            ' already attached. SearchFailed also reaches m_ContactSearch_SearchFailed through its
            ' Handles clause, so one failure publishes two ErrorLogEvents.
            RemoveHandler ContactSearch.SearchFailed, AddressOf Search_SearchException
            AddHandler ContactSearch.SearchFailed, AddressOf Search_SearchException

            ' Only the user's own contact is hooked here. Other contacts are hooked to
            ' Contact_ContactInformationChanged in RunWorkerCompleted, once the search has
            ' produced them.
            RemoveHandler LocalClient.Self.Contact.ContactInformationChanged, AddressOf SelfContact_ContactInformationChanged
            AddHandler LocalClient.Self.Contact.ContactInformationChanged, AddressOf SelfContact_ContactInformationChanged

            ' Mouse.OverrideCursor must be set on the dispatcher thread. CheckAccess picks a
            ' direct assignment when already on that thread and a background-priority Invoke
            ' otherwise; the same pattern repeats wherever the cursor changes.
            If Application.Current.Dispatcher.CheckAccess Then
                Mouse.OverrideCursor = Cursors.Wait
            Else
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Cursors.Wait))
            End If

            ' Builds the self item from the local client's own contact through the self path of
            ' LocateContactItemForUpdate. The result may be Nothing if that lookup fails.
            SelfContact = PopulateContactItemWithSelfContact(LocalClient.Self.Contact)
            SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.Caption_Label_FindingYour Is Nothing OrElse Tooltips.Caption_Label_FindingYour = String.Empty, "Finding Your Contact Details - Please wait...", Tooltips.Caption_Label_FindingYour))
            WriteToLogFile("Get contact details for '" & SelfContact.DisplayName & "'")
            ' Searches the GAL by the display name just read. The next call reads
            ' ContactSearch.SingleContact immediately, so it relies on the search having filled it
            ' by the time this call returns.
            ContactSearch.SearchForASingularPerson(SelfContact.DisplayName, "gal")
            WriteToLogFile("Got self contact details, trigger the availability changes")
            ' Copies availability, activity id, display name, primary email, the contact object
            ' and the photo from the search result into SelfContact. This replaces
            ' SelfContact.Contact with the GAL contact.
            TriggerSelfAvailabilityChange(ContactSearch.SingleContact, SelfContact)
            SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.Caption_Label_FoundYour Is Nothing OrElse Tooltips.Caption_Label_FoundYour = String.Empty, "Found Your Contact Details", Tooltips.Caption_Label_FoundYour))

            If Application.Current.Dispatcher.CheckAccess Then
                Mouse.OverrideCursor = Nothing
            Else
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Nothing))
            End If

            ' A fresh Mime instance is unlocked here, before MinimizeAndRun or DoMessageTest can
            ' start the timer whose ticks call LoadMime on it.
            MimeMsg = New Mime
            MimeMsg.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")

            ' The lists are created only after the self lookup. The self path never reads them;
            ' the contact path checks them before use.
            UserContacts = New List(Of ContactItem)
            HistoricContacts = New List(Of ContactItem)

            ' Each DelegateCommand pairs an execute method with a CanExecute function. The test
            ' commands are enabled only while not busy and while their feature flag is on; OkToRun
            ' is always enabled.
            TestMonitoringCommand = New DelegateCommand(AddressOf ExecuteTestMonitoringCommand, AddressOf CanExecuteTestMonitoringCommand)
            TestMsgProcessingCommand = New DelegateCommand(AddressOf ExecuteTestMsgProcessingCommand, AddressOf CanExecuteTestMsgProcessingCommand)
            OkToRunCommand = New DelegateCommand(AddressOf ExecuteOkToRunCommand, AddressOf CanExecuteOkToRunCommand)
        End Sub
#End Region
#Region "Commands"
        Private m_OkToRunCommand As ICommand
        Public Property OkToRunCommand As ICommand
            Get
                Return m_OkToRunCommand
            End Get
            Set(value As ICommand)
                m_OkToRunCommand = value
            End Set
        End Property
        Private Function CanExecuteOkToRunCommand() As Boolean
            Return True
        End Function
        Private Sub ExecuteOkToRunCommand()
            MinimizeAndRun()
        End Sub

        Private m_TestMonitoringCommand As ICommand
        Public Property TestMonitoringCommand As ICommand
            Get
                Return m_TestMonitoringCommand
            End Get
            Set(value As ICommand)
                m_TestMonitoringCommand = value
            End Set
        End Property
        ''' <summary>
        ''' Trace: IsBusy True returns False whatever Monitoring holds. IsBusy False with Monitoring
        ''' True returns True, and with Monitoring False returns False. The message test command
        ''' follows the same rule with MessageProcessing.
        ''' </summary>
        Private Function CanExecuteTestMonitoringCommand() As Boolean
            'your logic
            If IsBusy Then
                Return False
            ElseIf Monitoring Then
                Return True
            End If
            Return False
        End Function
        Private Sub ExecuteTestMonitoringCommand()
            DoMonitorTest()
        End Sub

        Private m_TestMsgProcessingCommand As ICommand
        Public Property TestMsgProcessingCommand As ICommand
            Get
                Return m_TestMsgProcessingCommand
            End Get
            Set(value As ICommand)
                m_TestMsgProcessingCommand = value
            End Set
        End Property
        Private Function CanExecuteTestMsgProcessingCommand() As Boolean
            'your logic
            If IsBusy Then
                Return False
            ElseIf MessageProcessing Then
                Return True
            End If
            Return False
        End Function
        Private Sub ExecuteTestMsgProcessingCommand()
            DoMessageTest()
        End Sub
#End Region
#Region "Public Functions"
        ''' <summary>
        ''' Does nothing unless MessageProcessing is True. Run it before the contact search
        ''' completes: RunWorkerCompleted fills Conversation.Contacts only if the helper exists, and
        ''' PollTimer_Tick exits at once while Conversation is Nothing.
        ''' </summary>
        Public Sub StartMessageProcessing()
            If MessageProcessing Then
                ' Register the conversation helper for inbound conversations
                Conversation = New LyncConversationHelper
                Conversation.Client = LocalClient
            End If
        End Sub
        ''' <summary>
        ''' Adds the three worker handlers without removing earlier ones, so it is meant to be
        ''' called once. A second call would run each handler twice, and RunWorkerAsync throws while
        ''' the worker is still busy.
        ''' </summary>
        Public Sub StartUserStatusMonitoring()
            ' get Lync settings and prime the display with the user contact>
            AddHandler LyncBgWorker.DoWork, AddressOf LyncBgWorker_DoWork
            AddHandler LyncBgWorker.RunWorkerCompleted, AddressOf LyncBgWorker_RunWorkerCompleted
            AddHandler LyncBgWorker.ProgressChanged, AddressOf LyncBgWorker_ProgressChanged
            IsBusy = True
            ' DoWork runs on a thread-pool thread. ProgressChanged and RunWorkerCompleted are
            ' raised through the synchronization context captured here, so they run on the UI
            ' thread when this is called from it.
            LyncBgWorker.RunWorkerAsync()
        End Sub
#End Region
#Region "Private Actions"
        ''' <summary>
        ''' Starts polling only when message processing is on. The minimize event is published in
        ''' every case, so the view reacts even with both features off.
        ''' </summary>
        Private Sub MinimizeAndRun()
            If MessageProcessing Then
                PollTimer = New DispatcherTimer
                AddHandler PollTimer.Tick, AddressOf PollTimer_Tick
                ' Trace: with PollInterval 30 the first poll happens 30 seconds after this call,
                ' and every 30 seconds after that until the idle back-off in PollTimer_Tick
                ' lengthens it.
                PollTimer.Interval = New TimeSpan(0, 0, PollInterval)
                PollTimer.Start()
            End If
            m_EventAgg.Publish(New MinimizeAndRunEvent())
        End Sub

        ''' <summary>
        ''' Two-stage presence test. This method publishes a different availability, which makes
        ''' SelfContact_ContactInformationChanged send a report. Fifteen seconds later
        ''' DoMonitorTestStateTimer_Tick publishes the saved availability, which produces a second
        ''' report. It exits silently when there is no client or it is not signed in.
        ''' </summary>
        Private Sub DoMonitorTest()
            ' test for lync settings here
            If LocalClient Is Nothing Then Exit Sub
            If LocalClient.State <> Lync.ClientState.SignedIn Then Exit Sub

            ' The timer is created disabled and enabled only after the first publish has begun
            ' without throwing. Its tick calls Stop, so it fires once per test.
            DoMonitorTestStateTimer = New DispatcherTimer
            AddHandler DoMonitorTestStateTimer.Tick, AddressOf DoMonitorTestStateTimer_Tick
            DoMonitorTestStateTimer.IsEnabled = False
            DoMonitorTestStateTimer.Interval = New TimeSpan(0, 0, 15)

            ' Saved so the second stage can restore exactly what the user had before the test.
            m_OriginalAvailability = LocalClient.Self.Contact.GetContactInformation(ContactInformationType.Availability)
            ' Trace: an original availability of Busy publishes Free; any other value, such as
            ' Free or Away, publishes Busy. Either way the published value differs from the
            ' current one, so a change event is raised.
            Dim publishedStates As New Dictionary(Of PublishableContactInformationType, Object) From {{PublishableContactInformationType.Availability, IIf(m_OriginalAvailability = ContactAvailability.Busy, ContactAvailability.Free, ContactAvailability.Busy)}}
            Dim stateObj = "Test Availability - First Stage"
            ' Element 0 must be the Self object, because PublicationCallback casts it back to Self
            ' to call EndPublishContactInformation. Element 1 is a stage label.
            Dim asyncState As Array = New Object() {LocalClient.Self, CObj(stateObj)}
            Try
                '"Trigger an availability change"
                LocalClient.Self.BeginPublishContactInformation(publishedStates, AddressOf PublicationCallback, asyncState)
                SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_MonitorTestText Is Nothing OrElse Tooltips.TipText_Message_MonitorTestText = String.Empty, "Testing 'Monitoring' for the current settings", Tooltips.TipText_Message_MonitorTestText) & " ... ")
                ' set the caliburn observable object first...
                ' The raise the command requery evvent
                IsBusy = True
                ' IsBusy is set first and then the re-query is raised, so both test buttons read
                ' the new busy state through their CanExecute functions.
                CommandManager.InvalidateRequerySuggested()

                If Application.Current.Dispatcher.CheckAccess Then
                    Mouse.OverrideCursor = Cursors.Wait
                Else
                    Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Cursors.Wait))
                End If

                ' If any step above throws, the catch blocks only log. The timer is never enabled,
                ' so the original availability is not restored by a second stage.
                DoMonitorTestStateTimer.IsEnabled = True
                DoMonitorTestStateTimer.Start()
            Catch ex As System.Runtime.InteropServices.COMException
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Lync Monitoring test failed due to a COM Exception", .ErrorNumber = ex.ErrorCode, .ErrorSection = "ContactsViewModel.DoMonitorTest", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            Catch ex As ArgumentException
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Lync Monitoring test failed due to an Argument Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMonitorTest", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Lync Monitoring test failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMonitorTest", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub
        ''' <summary>
        ''' Finds an account trigger that carries an IM-send action and posts a loopback text
        ''' message to the web service through it. It then starts PollTimer so the first non-idle
        ''' poll ends the test. It exits silently when the core server is not connected or there are
        ''' no accounts.
        ''' </summary>
        Private Sub DoMessageTest()
            Dim TestAccount As Email2DBCore.Email2DB.clsAccount = Nothing
            Dim TestTrigger As Email2DBCore.Email2DB.clsAccountTrigger = Nothing
            Dim TestMessage As String = String.Empty

            ' are we connected
            If Not Email2DBCore.Email2DB.Core.Server.Connected Then Exit Sub
            ' check for connection by the accounts
            If Email2DBCore.Email2DB.Core.Accounts Is Nothing Then Exit Sub
            ' Nothing or an empty account list ends the test before any state, timer or cursor
            ' changes.
            If Email2DBCore.Email2DB.Core.Accounts.Count = 0 Then Exit Sub

            Try
                ' The web service URL is the configured base with the service file name appended,
                ' unless the base already contains that name. A base ending in a slash gains the
                ' file name; a base that already names the file is used unchanged.
                Dim url = Email2DBCore.Email2DB.Core.Server.WebServicesURL & IIf(Email2DBCore.Email2DB.Core.Server.WebServicesURL.Contains("Email2DBws.asmx"), "", "Email2DBws.asmx")
                Dim svc As New Email2DBLyncClient.Email2DBws.Email2DBWS
                svc.Url = url

                m_Accounts = New List(Of Email2DBCore.Email2DB.clsAccount)
                ' Searches every action of every trigger of every account. Exit For leaves only
                ' the innermost loop, so the last matching trigger found in account and trigger
                ' order is the one used.
                For Each acct As Email2DBCore.Email2DB.clsAccount In Email2DBCore.Email2DB.Core.Accounts
                    For Each trig As Email2DBCore.Email2DB.clsAccountTrigger In acct.Triggers
                        For Each t As Object In trig.ActionList
                            ' The action's ToString is compared with a full type name, which is
                            ' what ToString yields for an object that does not override it.
                            If t.ToString = "Email2DBCore.Email2DB.clsActionExIMSend" Then
                                TestAccount = acct
                                TestTrigger = trig
                                Exit For
                            End If
                        Next
                    Next
                Next
                ' Header lines, a blank line, then the body, all with CRLF. Sender and recipient
                ' are both the signed-in user, and "Sent" is the UTC time in the default culture
                ' format.
                TestMessage = "From: " & SelfContact.DisplayName & " <" & SelfContact.PrimaryEmail & ">" & vbCrLf &
                            "Sent: " & DateTime.UtcNow.ToString & vbCrLf &
                            "To: " & SelfContact.DisplayName & " <" & SelfContact.PrimaryEmail & ">" & vbCrLf &
                            "Subject: Test Lync Message To User - " & SelfContact.DisplayName & " [LOOPBACK]" & vbCrLf & vbCrLf &
                            "Name = " & SelfContact.DisplayName & vbCrLf &
                            "This is a test message sent from Email2DB to check the Email2DB Lync Client is configured correctly"
                ' Send a test message if an account exists
                If (TestMessage.Length > 0) And (Not TestAccount Is Nothing) And (Not TestTrigger Is Nothing) Then
                    ' Posts only when a matching account and trigger were found. Without one, the
                    ' test still sets its flag and starts polling below.
                    svc.AddMessage(Email2DBCore.Email2DB.Core.Server.Username,
                                        Email2DBCore.Email2DB.Core.Server.Password,
                                        TestAccount.AccountID,
                                        TestTrigger.TriggerID,
                                        TestMessage)
                End If
                ' The test flag and a fresh timer are set up even when nothing was posted. The
                ' first tick that is not "No Messages" ends the test whether or not a message was
                ' delivered.
                m_IsTestMsg = True
                PollTimer = New DispatcherTimer
                AddHandler PollTimer.Tick, AddressOf PollTimer_Tick
                IsBusy = True
                CommandManager.InvalidateRequerySuggested()
                SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_MessageTestText1 Is Nothing OrElse Tooltips.TipText_Message_MessageTestText1 = String.Empty, "Testing 'Message Processing' for the current settings. A 'Lync' message should appear after", Tooltips.TipText_Message_MessageTestText1) & " " & PollInterval.ToString & " " & If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_MessageTestText2 Is Nothing OrElse Tooltips.TipText_Message_MessageTestText2 = String.Empty, "seconds", Tooltips.TipText_Message_MessageTestText2) & " ...")
                If Application.Current.Dispatcher.CheckAccess Then
                    Mouse.OverrideCursor = Cursors.Wait
                Else
                    Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Cursors.Wait))
                End If

                ' The timer starts after the status text and cursor are set, so the first poll
                ' comes PollInterval seconds after the wait cursor appears.
                PollTimer.Interval = New TimeSpan(0, 0, PollInterval)
                PollTimer.Start()
            Catch ex As System.Runtime.InteropServices.COMException
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Lync Message Processing test failed due to a COM Exception", .ErrorNumber = ex.ErrorCode, .ErrorSection = "ContactsViewModel.DoMessageTest", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            Catch ex As ArgumentException
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Lync Message Processing test failed due to an Argument Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMessageTest", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Lync Message Processing test failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMessageTest", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub
        ''' <summary>
        ''' Called from DoWork on the worker thread. It searches only when the client is signed in;
        ''' otherwise SuppressEvents is left as it was and ContactSearch.Contacts keeps its previous
        ''' contents.
        ''' </summary>
        Private Sub DoContactsSearch()
            Try
                ' Any failure, including a failure reading LocalClient.State, is published as an
                ' ErrorLogEvent and returns normally, so DoWork goes on to its cancellation and
                ' progress steps.
                WriteToLogFile("Begin contacts search")
                ' check lync is online
                If LocalClient.State = Lync.ClientState.SignedIn Then
                    ' supress events for all existing contacts
                    SuppressEvents = True
                    ' start a global search
                    ContactSearch.SearchForAllContacts("gal")
                End If
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Search for Lync contacts failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoContactsSearch", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub

        ''' <summary>
        ''' Appends one timestamped line to a log file under the roaming application-data folder.
        ''' Lines are written only when the process was started with -debuglog, and otherwise
        ''' nothing is touched on disk.
        ''' </summary>
        Private Sub WriteToLogFile(errString As String)
            Dim appDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient"
            Dim lyncClientLogFilespec As String = appDataFolder & "\Email2DBLyncClientLog.log"
            Dim WriteLogfile As Boolean = False

            ' The argument match is case-insensitive through ToLower, so "-DebugLog" also turns
            ' logging on. Index 0 is the executable path, and the loop checks it too.
            Dim args() As String = Environment.GetCommandLineArgs()
            If args.Length > 0 Then
                For i As Integer = 0 To UBound(args)
                    Select Case args(i).ToLower
                        Case "-debuglog"
                            WriteLogfile = True
                    End Select
                Next
            End If

            If WriteLogfile Then
                ' When the file exists, its attributes are reset to Normal so a read-only flag
                ' does not block the append. Otherwise a new file is created through StreamWriter.
                If File.Exists(lyncClientLogFilespec) Then
                    ' Open the file to read from.

                    File.SetAttributes(lyncClientLogFilespec, FileAttributes.Normal)

                    Using logfileStream As New FileStream(lyncClientLogFilespec, FileMode.Append, FileAccess.Write)
                        Using logfileWriter As New StreamWriter(logfileStream)

                            ' Each line starts with the UTC time in day/month/year 24-hour form
                            ' followed by " - " and the message.
                            logfileWriter.WriteLine(DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                            logfileWriter.Flush()
                            logfileWriter.Close()
                        End Using
                        logfileStream.Close()
                    End Using
                Else
                    Using createLogfile As New StreamWriter(lyncClientLogFilespec)
                        createLogfile.WriteLine(DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss - ") & errString)
                        createLogfile.Flush()
                        createLogfile.Close()
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies a photo stream to a uniquely named file in an Attachments folder and returns its
        ''' full path. It returns an empty string when the stream is Nothing or any step fails.
        ''' Callers attach the file to a Chilkat email and then delete it.
        ''' </summary>
        Private Function WriteAttachmentToFile(ByVal attatchmentStream As System.IO.Stream) As String
            ' define the file to write to and guid for filename 
            Dim fileToSaveTo As String
            Dim fileGuid As Guid = Guid.NewGuid
            Dim fileSpecGuid As String = fileGuid.ToString
            Dim AttachDir As String
            AttachDir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient\Attachments"
            ' The name is a UTC timestamp string, then the upper-cased GUID, then the ".eaf"
            ' extension. The GUID makes each name distinct per call.
            fileToSaveTo = AttachDir & "\" & DateTime.UtcNow.ToString("yyyymmddHHnnss") & fileSpecGuid.ToUpper & ".eaf"

            Try
                ' create the attachments directory if it doesn't exist
                If Not Directory.Exists(AttachDir) Then
                    ' The folder is created before the Nothing check, so it exists after the first
                    ' call even when no photo is written.
                    Directory.CreateDirectory(AttachDir)
                End If
                ' A Nothing stream returns an empty string, and both report handlers then skip the
                ' attachment.
                If attatchmentStream Is Nothing Then Return String.Empty
                ' check whether the source image file exists
                If File.Exists(fileToSaveTo) Then
                    ' set to normal attributes
                    File.SetAttributes(fileToSaveTo, FileAttributes.Normal)
                    ' delete the file
                    File.Delete(fileToSaveTo)

                    ' create the new image file
                    Dim attatchFileWriter As FileStream = File.Create(fileToSaveTo)
                    ' copy the default image file to the destination image file
                    attatchmentStream.Seek(0, SeekOrigin.Begin)
                    ' The stream is rewound because the same stream object is also given to
                    ' ProcessUserPhoto as the displayed photo's source, so its position may not be
                    ' at the start. The stream must support seeking.
                    attatchmentStream.CopyTo(attatchFileWriter)
                    ' close the file writer
                    attatchFileWriter.Close()
                Else
                    ' create the new image file
                    Dim attatchFileWriter As FileStream = File.Create(fileToSaveTo)
                    ' copy the default image file to the destination image file
                    attatchmentStream.Seek(0, SeekOrigin.Begin)
                    attatchmentStream.CopyTo(attatchFileWriter)
                    ' close the file writer
                    attatchFileWriter.Close()
                End If
                Return fileToSaveTo
            Catch ex As Exception
                ' Any failure, such as an unseekable stream or a locked folder, returns an empty
                ' string, so the email is sent without a photo rather than not at all.
                Return String.Empty
            End Try
        End Function
        ''' <summary>
        ''' Fills a ContactItem with every readable piece of Lync contact information. For other
        ''' contacts it updates the matching UserContacts item in place; for the user it builds a
        ''' new item. Each field read goes through GetInfo, so an unreadable field becomes Nothing
        ''' instead of an exception. It returns Nothing for a Nothing contact, an unmatched contact
        ''' or a failure.
        ''' </summary>
        Private Function LocateContactItemForUpdate(LyncContact As Contact, IsSelf As Boolean) As ContactItem
            Try
                If LyncContact Is Nothing Then Return Nothing
                Dim thisCon As ContactItem = Nothing

                'Find the dictionary entry based on contact object and get hte instance of the *Contact(Index).Activity property that is associated with this contact.
                If IsSelf = False Then
                    ' For a non-self contact the existing list item is reused, so callers and
                    ' UserContacts see the same updated object. With an empty list, which is the
                    ' case during the first search, a fresh item is built instead.
                    If Not UserContacts Is Nothing And UserContacts.Count > 0 Then
                        ' Find returns Nothing when no item wraps this Contact. That makes the
                        ' method return Nothing below, which is how unknown contacts are rejected.
                        thisCon = UserContacts.Find(Function(p) Object.Equals(p.Contact, LyncContact))
                    Else
                        thisCon = New ContactItem
                    End If
                Else
                    thisCon = New ContactItem
                End If

                ' The activity and its id are captured once here for the self path, which writes
                ' them back after setting LastActivity from the old SelfContact.
                Dim sAct As String = TryCast(GetInfo(Lync.ContactInformationType.Activity, LyncContact), String)
                Dim sActId As String = TryCast(GetInfo(Lync.ContactInformationType.ActivityId, LyncContact), String)

                ' Reached with Nothing only when Find matched no item.
                If thisCon IsNot Nothing Then
                    thisCon.Contact = LyncContact
                    thisCon.Activity = TryCast(GetInfo(Lync.ContactInformationType.Activity, LyncContact), String)
                    thisCon.ActivityId = TryCast(GetInfo(Lync.ContactInformationType.ActivityId, LyncContact), String)
                    thisCon.AttributionString = TryCast(GetInfo(Lync.ContactInformationType.AttributionString, LyncContact), String)
                    ' When GetInfo returns Nothing, CType yields the type's default: enum zero for
                    ' Availability and the other enums, False for IsOutOfOffice, and
                    ' DateTime.MinValue for the time fields. TryCast yields Nothing for strings
                    ' and lists.
                    thisCon.Availability = CType(GetInfo(Lync.ContactInformationType.Availability, LyncContact), Lync.ContactAvailability)
                    thisCon.AvailabilityStr = ProcessAvailability(thisCon.Availability)
                    thisCon.Capabilities = CType(GetInfo(Lync.ContactInformationType.Capabilities, LyncContact), Lync.ContactCapabilities)
                    thisCon.CapabilityDetails = TryCast(GetInfo(Lync.ContactInformationType.CapabilityDetails, LyncContact), List(Of Lync.PresenceCapability))
                    thisCon.CapabilityString = TryCast(GetInfo(Lync.ContactInformationType.CapabilityString, LyncContact), String)
                    thisCon.Company = TryCast(GetInfo(Lync.ContactInformationType.Company, LyncContact), String)
                    thisCon.ContactEndpoints = TryCast(GetInfo(Lync.ContactInformationType.ContactEndpoints, LyncContact), List(Of Lync.ContactEndpoint))
                    thisCon.ContactType = CType(GetInfo(Lync.ContactInformationType.ContactType, LyncContact), Lync.ContactType)
                    thisCon.CurrentCalendarState = CType(GetInfo(Lync.ContactInformationType.CurrentCalendarState, LyncContact), Lync.ContactCalendarState)
                    thisCon.CustomActivity = TryCast(GetInfo(Lync.ContactInformationType.CustomActivity, LyncContact), List(Of String))
                    thisCon.DefaultNote = TryCast(GetInfo(Lync.ContactInformationType.DefaultNote, LyncContact), String)
                    thisCon.DefaultNotePublishedTime = GetInfo(Lync.ContactInformationType.DefaultNotePublishedTime, LyncContact)
                    thisCon.DefaultNoteType = CType(GetInfo(Lync.ContactInformationType.DefaultNoteType, LyncContact), Lync.DefaultNoteType)
                    thisCon.Department = TryCast(GetInfo(Lync.ContactInformationType.Department, LyncContact), String)
                    thisCon.Description = TryCast(GetInfo(Lync.ContactInformationType.Description, LyncContact), String)
                    thisCon.DisplayName = TryCast(GetInfo(Lync.ContactInformationType.DisplayName, LyncContact), String)
                    thisCon.EmailAddresses = TryCast(GetInfo(Lync.ContactInformationType.EmailAddresses, LyncContact), List(Of String))
                    thisCon.FirstName = TryCast(GetInfo(Lync.ContactInformationType.FirstName, LyncContact), String)
                    thisCon.HomePageUrl = TryCast(GetInfo(Lync.ContactInformationType.HomePageUrl, LyncContact), String)
                    thisCon.SourceNetwork = CType(GetInfo(Lync.ContactInformationType.SourceNetwork, LyncContact), Lync.SourceNetworkType)
                    ' The icon URL and stream are read only for Active Directory contacts. Other
                    ' contacts keep whatever icon values the item already held.
                    If thisCon.SourceNetwork = Lync.SourceNetworkType.ActiveDirectory Then
                        thisCon.IconUrl = TryCast(GetInfo(Lync.ContactInformationType.IconUrl, LyncContact), String)
                        If thisCon.IconUrl.Length > 0 Then
                            thisCon.IconStream = TryCast(GetInfo(Lync.ContactInformationType.IconStream, LyncContact), IO.Stream)
                        End If
                    End If
                    thisCon.IdleStartTime = CType(GetInfo(Lync.ContactInformationType.IdleStartTime, LyncContact), DateTime)
                    thisCon.InstantMessageAddresses = TryCast(GetInfo(Lync.ContactInformationType.InstantMessageAddresses, LyncContact), List(Of String))
                    thisCon.IsOutOfOffice = CType(GetInfo(Lync.ContactInformationType.IsOutOfOffice, LyncContact), Boolean)
                    thisCon.LastName = TryCast(GetInfo(Lync.ContactInformationType.LastName, LyncContact), String)
                    thisCon.LocationName = TryCast(GetInfo(Lync.ContactInformationType.LocationName, LyncContact), String)
                    thisCon.MeetingLocation = TryCast(GetInfo(Lync.ContactInformationType.MeetingLocation, LyncContact), String)
                    thisCon.MeetingSubject = TryCast(GetInfo(Lync.ContactInformationType.MeetingSubject, LyncContact), String)
                    thisCon.NextCalendarState = CType(GetInfo(Lync.ContactInformationType.NextCalendarState, LyncContact), Lync.ContactCalendarState)
                    thisCon.NextCalendarStateStartTime = CType(GetInfo(Lync.ContactInformationType.NextCalendarStateStartTime, LyncContact), DateTime)
                    thisCon.Office = TryCast(GetInfo(Lync.ContactInformationType.Office, LyncContact), String)
                    thisCon.OutOfOfficeNote = TryCast(GetInfo(Lync.ContactInformationType.OutOfOfficeNote, LyncContact), String)
                    thisCon.PersonalNote = TryCast(GetInfo(Lync.ContactInformationType.PersonalNote, LyncContact), String)
                    ' The raw photo stream is kept for the report attachment and also decoded for
                    ' display. Without a stream, the bundled gray placeholder image is shown.
                    thisCon.PhotoStream = SetUserPhotoStream(thisCon.Contact)
                    thisCon.Photo = If(Not thisCon.PhotoStream Is Nothing, ProcessUserPhoto(thisCon.PhotoStream), New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png")))
                    thisCon.PrimaryEmail = TryCast(GetInfo(Lync.ContactInformationType.PrimaryEmail, LyncContact), String)
                    ' The Reserved values are stored as untyped objects, exactly as Lync returns
                    ' them.
                    thisCon.Reserved1 = GetInfo(Lync.ContactInformationType.Reserved1, LyncContact)
                    thisCon.Reserved2 = GetInfo(Lync.ContactInformationType.Reserved2, LyncContact)
                    thisCon.Reserved3 = GetInfo(Lync.ContactInformationType.Reserved3, LyncContact)
                    thisCon.Reserved4 = GetInfo(Lync.ContactInformationType.Reserved4, LyncContact)
                    thisCon.Reserved5 = GetInfo(Lync.ContactInformationType.Reserved5, LyncContact)
                    thisCon.Reserved6 = GetInfo(Lync.ContactInformationType.Reserved6, LyncContact)
                    thisCon.Reserved7 = GetInfo(Lync.ContactInformationType.Reserved7, LyncContact)
                    thisCon.Reserved8 = GetInfo(Lync.ContactInformationType.Reserved8, LyncContact)
                    thisCon.Reserved9 = GetInfo(Lync.ContactInformationType.Reserved9, LyncContact)
                    thisCon.Reserved10 = GetInfo(Lync.ContactInformationType.Reserved10, LyncContact)
                    thisCon.Reserved11 = GetInfo(Lync.ContactInformationType.Reserved11, LyncContact)
                    thisCon.Reserved12 = GetInfo(Lync.ContactInformationType.Reserved12, LyncContact)
                    thisCon.Reserved13 = GetInfo(Lync.ContactInformationType.Reserved13, LyncContact)
                    thisCon.Reserved14 = GetInfo(Lync.ContactInformationType.Reserved14, LyncContact)
                    thisCon.Reserved15 = GetInfo(Lync.ContactInformationType.Reserved15, LyncContact)
                    thisCon.TimeZone = TryCast(GetInfo(Lync.ContactInformationType.TimeZone, LyncContact), String)
                    thisCon.TimeZoneBias = CType(GetInfo(Lync.ContactInformationType.TimeZoneBias, LyncContact), Int32)
                    thisCon.Title = TryCast(GetInfo(Lync.ContactInformationType.Title, LyncContact), String)
                    'Update the historic contact
                    If IsSelf = False Then
                        ' For other contacts, LastActivity comes from the HistoricContacts
                        ' snapshot.
                        SetHistoricActivity(LyncContact, thisCon)
                    Else
                        ' For the user, the previous activity comes from the current SelfContact
                        ' before any caller replaces it. Trace: SelfContact.Activity "Available"
                        ' and a new activity "Busy" give LastActivity "Available" and Activity
                        ' "Busy".
                        thisCon.LastActivity = SelfContact.Activity
                        thisCon.LastActivityId = SelfContact.ActivityId
                        thisCon.Activity = sAct
                        thisCon.ActivityId = sActId
                    End If
                    Return thisCon
                Else
                    Return Nothing
                End If
            Catch ex As Microsoft.Lync.Model.ItemNotFoundException
                ' do nothing to see what turns up in the logfiles
            Catch ex As Exception
                ' An ItemNotFoundException is swallowed without logging and falls through to
                ' return Nothing. Every other exception is logged before returning Nothing.
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Location of 'ContactItem' for update failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.LocateContactItemForUpdate", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets LastActivity on a freshly updated item by comparing its new Activity with the
        ''' snapshot in HistoricContacts. It acts only when both UserContacts and HistoricContacts
        ''' hold items.
        ''' </summary>
        Private Sub SetHistoricActivity(Contact As Lync.Contact, ByRef ContactItem As ContactItem)
            Try
                If Not UserContacts Is Nothing And UserContacts.Count > 0 And (Not HistoricContacts Is Nothing And HistoricContacts.Count > 0) Then
                    ' Matches the snapshot by the same Contact object, which works because the
                    ' clones still refer to the original Contact.
                    Dim historicContactItem As ContactItem = HistoricContacts.Find(Function(p) Object.Equals(p.Contact, Contact))
                    ' Trace: snapshot "Available" and new activity "In a meeting" set LastActivity
                    ' to "Available". The snapshot is then retaken, so the next change is compared
                    ' with "In a meeting".
                    If ContactItem.Activity <> historicContactItem.Activity Then
                        ContactItem.LastActivity = historicContactItem.Activity
                        ContactItem.LastActivityId = historicContactItem.ActivityId
                        ' The whole snapshot is rebuilt from clones of the current UserContacts,
                        ' not just this contact's entry.
                        HistoricContacts = (From x As ContactItem In UserContacts
                                            Select x.Clone).Cast(Of ContactItem).ToList
                    Else
                        ' With no change in activity, the previous-activity fields are cleared, so
                        ' a report shows an empty "From" value.
                        ContactItem.LastActivity = ""
                        ContactItem.LastActivityId = ""
                    End If

                End If
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Setting the historic activity failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.SetHistoricActivity", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub

        ''' <summary>
        ''' Turns a Lync availability into the short label stored in AvailabilityStr. Idle variants
        ''' share the label of their base state, and Offline, Invalid and None all read "Offline".
        ''' </summary>
        Private Function ProcessAvailability(ByVal Availability As Lync.ContactAvailability) As String
            Try
                Select Case Availability
                    Case Lync.ContactAvailability.Offline, Lync.ContactAvailability.Invalid, Lync.ContactAvailability.None
                        Return "Offline"
                    Case Lync.ContactAvailability.Away, Lync.ContactAvailability.TemporarilyAway
                        Return "Away"
                    Case Lync.ContactAvailability.Busy, Lync.ContactAvailability.BusyIdle
                        Return "Busy"
                    Case Lync.ContactAvailability.DoNotDisturb
                        Return "DND!"
                    Case Lync.ContactAvailability.Free, Lync.ContactAvailability.FreeIdle
                        Return "Available"
                End Select
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Processing the availability value into a description failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.ProcessAvailability", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
            ' Any availability not listed above, including a value read as the default zero, maps
            ' to an empty label.
            Return ""
        End Function

        ''' <summary>
        ''' Returns the self item from LocateContactItemForUpdate's self path, or Nothing on
        ''' failure. The Index of -1 is set on an item that the next line replaces.
        ''' </summary>
        Private Function PopulateContactItemWithSelfContact(ThisContact As Lync.Contact) As ContactItem
            Try
                Dim con As New ContactItem
                con.Index = -1
                con = LocateContactItemForUpdate(ThisContact, True)
                Return con
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Populating a 'ContactItem' with the logged in user's details failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.PopulateContactItemWithSelfContact", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the displayed contact list from search results, skipping contacts whose display
        ''' name occurs in ContactToExclude. The self name and email parameters are accepted but not
        ''' read. Any exception is logged and returns Nothing.
        ''' </summary>
        Private Function PopulateContactItemWithContactList(ByVal Contacts As List(Of Lync.Contact), ByVal SelfClientName As String, ByVal SelfClientEmail As String, Optional ByVal ContactToExclude As String = "") As List(Of ContactItem)
            Try
                Dim retList As New List(Of ContactItem)
                Dim counter As Integer = 0
                For Each contact As Lync.Contact In Contacts
                    Dim c As New ContactItem
                    c = LocateContactItemForUpdate(contact, False)
                    ' The exclusion is a substring test of ContactToExclude containing the
                    ' contact's name. For example, exclusion "Team Lead" skips a contact named
                    ' "Team". A Nothing display name becomes "", which every string contains, so
                    ' unnamed contacts are skipped whenever an exclusion is given.
                    If ContactToExclude <> "" And ContactToExclude.Contains(If(c.DisplayName, String.Empty)) Then
                        ' skip this contact as we are excluding it
                    Else
                        ' Indexes count only kept contacts, so they run 0, 1, 2 with no gaps even
                        ' when contacts are skipped.
                        c.Index = counter
                        retList.Add(c)
                        counter += 1
                    End If
                Next
                Return retList
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Populating the list of 'ContactItem' with the logged in user's contacts list failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.PopulateContactItemWithContactList", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies presence and identity values from the GAL search result into an existing
        ''' ContactItem, which the constructor uses for SelfContact. The activity text is read but
        ''' not stored.
        ''' </summary>
        Private Sub TriggerSelfAvailabilityChange(ThisContact As Lync.Contact, TheContactItem As ContactItem)
            Try
                Dim availabilityObj As Object = ThisContact.GetContactInformation(ContactInformationType.Availability)
                Dim activitiObj As Object = ThisContact.GetContactInformation(ContactInformationType.Activity)
                Dim activitiIdObj As Object = ThisContact.GetContactInformation(ContactInformationType.ActivityId)
                Dim displaynameObj As Object = ThisContact.GetContactInformation(ContactInformationType.DisplayName)
                Dim furnoObj As Object = ThisContact.GetContactInformation(ContactInformationType.PrimaryEmail)
                ' Each assignment happens in order, so if a later ToString throws, the fields set
                ' before it keep their new values and the error is logged.
                TheContactItem.Availability = availabilityObj
                TheContactItem.AvailabilityStr = ProcessAvailability(availabilityObj)
                TheContactItem.ActivityId = activitiIdObj.ToString
                TheContactItem.DisplayName = displaynameObj.ToString
                TheContactItem.PrimaryEmail = furnoObj.ToString
                TheContactItem.Contact = ThisContact
                ' The photo comes through SetUserPhoto, which returns the gray placeholder
                ' whenever no photo stream can be read.
                TheContactItem.Photo = SetUserPhoto(ThisContact)
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Update of the logged in user's availability failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.TriggerSelfAvailabilityChange", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the contact's photo decoded to 32 by 32 pixels, or the gray placeholder image. A
        ''' Nothing contact skips the Try and returns the placeholder at the end.
        ''' </summary>
        Private Function SetUserPhoto(ByVal TheContact As Lync.Contact) As BitmapImage
            Dim userImageStream As IO.Stream = Nothing
            If Not TheContact Is Nothing Then
                Try
                    userImageStream = TryCast(TheContact.GetContactInformation(ContactInformationType.Photo), IO.Stream)
                    ' Exit Function leaves through Finally, which assigns the result to the
                    ' function name, and that value is returned. On any exception the stream is
                    ' still Nothing, so both the Catch and Finally paths produce the placeholder.
                    Exit Function
                Catch ex As ItemNotFoundException
                    Return New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png"))
                Catch ex As NotReadyException
                    Return New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png"))
                Catch ex As Exception
                    Return New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png"))
                Finally
                    ' When the photo was read, Finally's assignment is what the caller receives.
                    If userImageStream IsNot Nothing Then
                        SetUserPhoto = ProcessUserPhoto(userImageStream)
                    Else
                        SetUserPhoto = New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png"))
                    End If
                End Try
            End If
            Return New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png"))
        End Function

        ''' <summary>
        ''' Returns the raw photo stream, or Nothing when there is no contact, no photo or any
        ''' failure. LocateContactItemForUpdate stores the result in PhotoStream for both display
        ''' and the report attachment.
        ''' </summary>
        Private Function SetUserPhotoStream(ByVal TheContact As Lync.Contact) As IO.Stream
            If Not TheContact Is Nothing Then
                Try
                    Return TryCast(TheContact.GetContactInformation(ContactInformationType.Photo), IO.Stream)
                Catch ex As ItemNotFoundException
                    Return Nothing
                Catch ex As NotReadyException
                    Return Nothing
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Decodes a photo stream into a BitmapImage. A Nothing stream gives the gray placeholder.
        ''' </summary>
        Private Function ProcessUserPhoto(ByVal Picture As IO.Stream) As BitmapImage
            If Picture IsNot Nothing Then
                Dim retImage As BitmapImage = New BitmapImage
                retImage.BeginInit()
                retImage.StreamSource = Picture
                retImage.CreateOptions = BitmapCreateOptions.None
                ' Setting both decode sizes scales the image to exactly 32 by 32 pixels, whatever
                ' its original aspect ratio.
                retImage.DecodePixelWidth = 32
                retImage.DecodePixelHeight = 32
                retImage.EndInit()
                Return retImage
            Else
                Return New BitmapImage(New Uri("pack://application:,,,/Images/PersonQuestGray32.png"))
            End If
        End Function
        ''' <summary>
        ''' Fetches one pending Lync message from the core server over HTTP GET and returns the
        ''' response body. It returns "" when the server is missing or disconnected, or the status
        ''' is not OK, and a text starting "An error occurred: " on any exception. PollTimer_Tick
        ''' tells these outcomes apart by their text.
        ''' </summary>
        Private Function HttpGet() As String
            If Email2DBCore.Email2DB.Core.Server Is Nothing Then Return ""
            If Not Email2DBCore.Email2DB.Core.Server.Connected Then Return ""
            ' Credentials go in the query string, escaped so that characters like "&" or "=" in a
            ' password cannot split the parameters; "a&b" becomes "a%26b".
            Dim IMjsonPostURL As String = Email2DBCore.Email2DB.Core.Server.WebServicesURL & "getlyncmessage.aspx?username=" & Uri.EscapeDataString(Email2DBCore.Email2DB.Core.Server.Username) & "&password=" & Uri.EscapeDataString(Email2DBCore.Email2DB.Core.Server.Password)

            Dim resp As HttpWebResponse
            Dim respData As String = ""

            Try
                Dim req As HttpWebRequest = WebRequest.Create(IMjsonPostURL)
                req.Accept = "*/*"
                req.AllowAutoRedirect = True
                req.UserAgent = "http_requester/0.1"
                ' The request waits up to 60000 ms, which is 60 seconds. PollTimer_Tick calls this
                ' synchronously from the dispatcher thread.
                req.Timeout = 60000
                req.Method = "GET"
                req.ContentType = "text/xml; encoding='utf-8"
                resp = req.GetResponse

                ' Only a 200 response body is read. Any other status that does not throw leaves
                ' respData as "".
                If resp.StatusCode = HttpStatusCode.OK Then
                    Dim sr As StreamReader = New StreamReader(resp.GetResponseStream)
                    respData = sr.ReadToEnd()
                End If
                resp.Close()
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "Getting the lync messages from the Email2DB server failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.HttpGet", .ExceptionDetail = ex}
                m_EventAgg.Publish(ex2)
                ' This prefix is what PollTimer_Tick looks for to treat a poll as failed.
                respData = "An error occurred: " & ex.Message
            End Try

            Return respData
        End Function
        ''' <summary>
        ''' Publishes a StatusTextEvent through the aggregator for the view to show. Callers pass ""
        ''' to clear the status once a test or load finishes.
        ''' </summary>
        Private Sub SetStatusText(ByVal StatusMessage As String)
            Dim StatusTextEventData = New StatusTextEvent With {.StatusText = StatusMessage}
            m_EventAgg.Publish(StatusTextEventData)
        End Sub
#End Region
#Region "Event Handlers"
        ''' <summary>
        ''' Reports the signed-in user's presence changes. Only availability changes count, and only
        ''' while Monitoring is on and the core server is connected. The handler refreshes
        ''' SelfContact, builds a Chilkat email carrying the photo and X- headers for each field,
        ''' and posts its MIME text to the configured account and trigger.
        ''' </summary>
        Private Sub SelfContact_ContactInformationChanged(ByVal source As Object, ByVal data As ContactInformationChangedEventArgs)
            If Not SuppressEvents Then
                Try
                    ' Get the availability
                    If data.ChangedContactInformation.Contains(ContactInformationType.Availability) Then
                        Dim NamehashAgent As New HashHelper
                        Dim EmailObj As New Chilkat.Email
                        Dim attachFilespec As String = String.Empty
                        Dim lyncContact As Lync.Contact = CType(source, Lync.Contact)
                        Dim contact As New ContactItem
                        ' Both conditions are evaluated because And does not short-circuit. When
                        ' either fails, nothing is sent and SelfContact is left as it was.
                        If (Monitoring) And (Email2DBCore.Email2DB.Core.Server.Connected) Then
                            If (Not lyncContact Is Nothing) Then
                                contact = SelfContact
                                If (Not Email2DBCore.Email2DB.Core.Server Is Nothing) Then
                                    ' Triggers that supply data back using the clsExIM type AND the disconnect action
                                    Dim url = Email2DBCore.Email2DB.Core.Server.WebServicesURL & IIf(Email2DBCore.Email2DB.Core.Server.WebServicesURL.Contains("Email2DBws.asmx"), "", "Email2DBws.asmx")
                                    Dim svc As New Email2DBLyncClient.Email2DBws.Email2DBWS
                                    svc.Url = url
                                    ' The self path takes LastActivity from the current
                                    ' SelfContact, so assigning the result afterwards moves the
                                    ' previous activity into LastActivity for the email body.
                                    contact = LocateContactItemForUpdate(lyncContact, True)
                                    If contact IsNot Nothing Then SelfContact = contact

                                    ' Trace: with GlobalFromEmailAddress empty, From becomes
                                    ' "DisplayName <PrimaryEmail>" of the user; with it set, that
                                    ' address is used instead.
                                    EmailObj.From = If(GlobalFromEmailAddress.Length > 0, GlobalFromEmailAddress, contact.DisplayName & " <" & contact.PrimaryEmail & ">")
                                    ' With a report address, the recipient name is blank and the
                                    ' address is the report address. Without one, the user's own
                                    ' name and email are used.
                                    EmailObj.AddTo(If(ReportEmailAddress.Length > 0, "", contact.DisplayName), If(ReportEmailAddress.Length > 0, ReportEmailAddress, contact.PrimaryEmail))
                                    EmailObj.Subject = Tooltips.TipText_Message_LyncStatus & " - " & contact.DisplayName & " [" & contact.Activity & "]"

                                    attachFilespec = String.Empty
                                    ' The photo is written to a temporary file because
                                    ' AddFileAttachment takes a file path.
                                    attachFilespec = WriteAttachmentToFile(contact.PhotoStream)
                                    If attachFilespec.Length > 0 Then
                                        Dim attachStatus As String = String.Empty
                                        attachStatus = EmailObj.AddFileAttachment(attachFilespec)
                                        ' A non-empty result from AddFileAttachment leads to
                                        ' deleting the temporary file; an empty result leaves the
                                        ' file in the Attachments folder.
                                        If attachStatus.Length > 0 Then File.Delete(attachFilespec)
                                    End If

                                    ' Each X- header carries one contact field so the receiving
                                    ' trigger can read structured values from the message.
                                    EmailObj.AddHeaderField("X-DisplayName", contact.DisplayName)
                                    EmailObj.AddHeaderField("X-FirstName", contact.FirstName)
                                    EmailObj.AddHeaderField("X-LastName", contact.LastName)
                                    EmailObj.AddHeaderField("X-Title", contact.Title)
                                    EmailObj.AddHeaderField("X-LocationName", contact.LocationName)
                                    EmailObj.AddHeaderField("X-Company", contact.Company)
                                    EmailObj.AddHeaderField("X-Department", contact.Department)
                                    EmailObj.AddHeaderField("X-Office", contact.Office)
                                    EmailObj.AddHeaderField("X-Description", contact.Description)
                                    EmailObj.AddHeaderField("X-HomePageUrl", contact.HomePageUrl)
                                    EmailObj.AddHeaderField("X-ContactType", contact.ContactType)
                                    EmailObj.AddHeaderField("X-Capabilities", contact.Capabilities)
                                    EmailObj.AddHeaderField("X-CapabilityString", contact.CapabilityString)
                                    EmailObj.AddHeaderField("X-AttributionString", contact.AttributionString)
                                    ' attachFilespec is reused as a buffer to join a list with
                                    ' commas: {"a@x", "b@x"} gives "a@x,b@x", and a Nothing list
                                    ' gives "". The same steps repeat for IM addresses and custom
                                    ' activities.
                                    attachFilespec = String.Empty
                                    If contact.EmailAddresses IsNot Nothing Then
                                        For Each emailAddrItem As String In contact.EmailAddresses
                                            If attachFilespec.Length = 0 Then
                                                attachFilespec = emailAddrItem
                                            Else
                                                attachFilespec = attachFilespec & "," & emailAddrItem
                                            End If
                                        Next
                                    End If
                                    EmailObj.AddHeaderField("X-EmailAddresses", attachFilespec)
                                    attachFilespec = String.Empty
                                    If contact.InstantMessageAddresses IsNot Nothing Then
                                        For Each imAddrItem As String In contact.InstantMessageAddresses
                                            If attachFilespec.Length = 0 Then
                                                attachFilespec = imAddrItem
                                            Else
                                                attachFilespec = attachFilespec & "," & imAddrItem
                                            End If
                                        Next
                                    End If
                                    EmailObj.AddHeaderField("X-InstantMessageAddresses", attachFilespec)
                                    EmailObj.AddHeaderField("X-Activity", contact.Activity)
                                    EmailObj.AddHeaderField("X-ActivityID", contact.ActivityId)
                                    attachFilespec = String.Empty
                                    If contact.CustomActivity IsNot Nothing Then
                                        For Each custActivityItem As String In contact.CustomActivity
                                            If attachFilespec.Length = 0 Then
                                                attachFilespec = custActivityItem
                                            Else
                                                attachFilespec = attachFilespec & "," & custActivityItem
                                            End If
                                        Next
                                    End If
                                    EmailObj.AddHeaderField("X-CustomActivity", attachFilespec)
                                    EmailObj.AddHeaderField("X-MeetingSubject", contact.MeetingSubject)
                                    EmailObj.AddHeaderField("X-MeetingLocation", contact.MeetingLocation)
                                    EmailObj.AddHeaderField("X-TimeZone", contact.TimeZone)
                                    EmailObj.AddHeaderField("X-TimeZoneBias", contact.TimeZoneBias)
                                    EmailObj.AddHeaderField("X-DefaultNote", contact.DefaultNote)
                                    ' The time is paired with the local UTC offset for that
                                    ' instant. "s" gives the sortable date and time, and "zzz" the
                                    ' signed offset such as "+01:00", joined by a space.
                                    Dim dateStr = New DateTimeOffset(contact.DefaultNotePublishedTime, TimeZoneInfo.Local.GetUtcOffset(contact.DefaultNotePublishedTime))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-DefaultNotePublishedTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    EmailObj.AddHeaderField("X-DefaultNoteType", contact.DefaultNoteType)
                                    EmailObj.AddHeaderField("X-OutOfOfficeNote", contact.OutOfOfficeNote)
                                    EmailObj.AddHeaderField("X-IsOutOfOffice", contact.IsOutOfOffice)
                                    EmailObj.AddHeaderField("X-PersonalNote", contact.PersonalNote)
                                    EmailObj.AddHeaderField("X-CurrentCalendarState", contact.CurrentCalendarState)
                                    EmailObj.AddHeaderField("X-NextCalendarState", contact.NextCalendarState)
                                    dateStr = New DateTimeOffset(contact.NextCalendarStateStartTime, TimeZoneInfo.Local.GetUtcOffset(contact.NextCalendarStateStartTime))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-NextCalendarStateStartTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    dateStr = New DateTimeOffset(contact.IdleStartTime, TimeZoneInfo.Local.GetUtcOffset(contact.IdleStartTime))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-IdleStartTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    EmailObj.AddHeaderField("X-SourceNetwork", contact.SourceNetwork)
                                    ' The status-change time is the current local time. dateStr
                                    ' keeps this last value, which is also printed in the body's
                                    ' time line below.
                                    dateStr = New DateTimeOffset(DateTime.Now, TimeZoneInfo.Local.GetUtcOffset(DateTime.Now))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-StatusChangedTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))

                                    Dim Tip1 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_MessageFrom Is Nothing OrElse Tooltips.TipText_Message_MessageFrom = String.Empty, "Message from", Tooltips.TipText_Message_MessageFrom)
                                    Dim Tip2 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_TheUser Is Nothing OrElse Tooltips.TipText_Message_TheUser = String.Empty, "The user", Tooltips.TipText_Message_TheUser)
                                    Dim Tip3 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_From Is Nothing OrElse Tooltips.TipText_Message_From = String.Empty, "From", Tooltips.TipText_Message_From)
                                    Dim Tip4 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_To Is Nothing OrElse Tooltips.TipText_Message_To = String.Empty, "To", Tooltips.TipText_Message_To)
                                    Dim Tip5 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_At Is Nothing OrElse Tooltips.TipText_Message_At = String.Empty, "At", Tooltips.TipText_Message_At)
                                    Dim Tip6 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_ChangedTheirStatus Is Nothing OrElse Tooltips.TipText_Message_ChangedTheirStatus = String.Empty, "changed their status", Tooltips.TipText_Message_ChangedTheirStatus)
                                    ' The body reads as the intro, then "The user <name> changed
                                    ' their status", then a From line with the quoted
                                    ' LastActivity, a To line with the quoted new Activity, and an
                                    ' At line with the status-change time.
                                    EmailObj.AddPlainTextAlternativeBody(Tip1 & " Email2DB Lync Client ... " & vbCrLf & vbCrLf & Tip2 & " " & contact.DisplayName & " " & Tip6 & " - " & vbCrLf & vbCrLf &
                                                                         Tip3 & " '" & contact.LastActivity & "'" & vbCrLf &
                                                                        Tip4 & " '" & contact.Activity & "'" & vbCrLf & Tip5 & " " & dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    ' This local string shadows the class's Chilkat Mime field
                                    ' inside this block.
                                    Dim MimeMsg As String = EmailObj.GetMime
                                    WriteToLogFile("New MIME Created ... " & vbCrLf & vbCrLf & MimeMsg)
                                    ' add the message
                                    If (MimeMsg.Length > 0) And (Not Em2DbAccount = String.Empty) And (Not Em2DbTrigger = String.Empty) Then
                                        ' Posts only when the MIME text is non-empty and both the
                                        ' account and trigger are set. Otherwise the message is
                                        ' built and logged but never sent.
                                        svc.AddMessage(Email2DBCore.Email2DB.Core.Server.Username,
                                                            Email2DBCore.Email2DB.Core.Server.Password,
                                                            Em2DbAccount,
                                                            Em2DbTrigger,
                                                            MimeMsg)
                                    End If
                                End If
                            End If
                        End If
                        NamehashAgent = Nothing
                    End If
                Catch ex As IO.InvalidDataException
                    Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The logged in Lync User changed their status but the report to Email2Db failed due to a 'System.IO.InvalidDataException'", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.SelfContact_ContactInformationChanged", .ExceptionDetail = ex}
                    m_EventAgg.Publish(ex2)
                Catch ex As Exception
                    Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The logged in Lync User changed their status but the report to Email2Db failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.SelfContact_ContactInformationChanged", .ExceptionDetail = ex}
                    m_EventAgg.Publish(ex2)
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Same reporting flow as the self handler, for a contact hooked in RunWorkerCompleted. The
        ''' differences are the item lookup, the recipient and the subject.
        ''' </summary>
        Private Sub Contact_ContactInformationChanged(ByVal source As Object, ByVal data As ContactInformationChangedEventArgs)
            If Not SuppressEvents Then
                Try
                    ' Get the availability
                    If data.ChangedContactInformation.Contains(ContactInformationType.Availability) Then
                        Dim NamehashAgent As New HashHelper
                        Dim EmailObj As New Chilkat.Email
                        Dim attachFilespec As String = String.Empty
                        Dim lyncContact As Lync.Contact = CType(source, Lync.Contact)
                        Dim contact As New ContactItem
                        If (Monitoring) And (Email2DBCore.Email2DB.Core.Server.Connected) Then
                            If (Not lyncContact Is Nothing) Then
                                ' Updates the matching UserContacts item in place and fills its
                                ' LastActivity from the HistoricContacts snapshot. A contact not
                                ' in UserContacts yields Nothing.
                                contact = LocateContactItemForUpdate(lyncContact, False)
                                If (Not Email2DBCore.Email2DB.Core.Server Is Nothing) Then
                                    ' Triggers that supply data back using the clsExIM type AND the disconnect action
                                    Dim url = Email2DBCore.Email2DB.Core.Server.WebServicesURL & IIf(Email2DBCore.Email2DB.Core.Server.WebServicesURL.Contains("Email2DBws.asmx"), "", "Email2DBws.asmx")
                                    Dim svc As New Email2DBLyncClient.Email2DBws.Email2DBWS
                                    svc.Url = url

                                    EmailObj.From = If(GlobalFromEmailAddress.Length > 0, GlobalFromEmailAddress, contact.DisplayName & " <" & contact.PrimaryEmail & ">")
                                    ' Without a report address, a change in another contact's
                                    ' presence is reported to the signed-in user, not to that
                                    ' contact.
                                    EmailObj.AddTo(If(ReportEmailAddress.Length > 0, "", SelfContact.DisplayName), If(ReportEmailAddress.Length > 0, ReportEmailAddress, SelfContact.PrimaryEmail))
                                    ' The subject line here is fixed English text rather than a
                                    ' Tooltips caption.
                                    EmailObj.Subject = "Lync User status changed for - " & contact.DisplayName & " [" & contact.Activity & "]"
                                    attachFilespec = String.Empty
                                    attachFilespec = WriteAttachmentToFile(contact.PhotoStream)
                                    If attachFilespec.Length > 0 Then
                                        Dim attachStatus As String = String.Empty
                                        attachStatus = EmailObj.AddFileAttachment(attachFilespec)
                                        If attachStatus.Length > 0 Then File.Delete(attachFilespec)
                                    End If
                                    EmailObj.AddHeaderField("X-DisplayName", contact.DisplayName)
                                    EmailObj.AddHeaderField("X-FirstName", contact.FirstName)
                                    EmailObj.AddHeaderField("X-LastName", contact.LastName)
                                    EmailObj.AddHeaderField("X-Title", contact.Title)
                                    EmailObj.AddHeaderField("X-LocationName", contact.LocationName)
                                    EmailObj.AddHeaderField("X-Company", contact.Company)
                                    EmailObj.AddHeaderField("X-Department", contact.Department)
                                    EmailObj.AddHeaderField("X-Office", contact.Office)
                                    EmailObj.AddHeaderField("X-Description", contact.Description)
                                    EmailObj.AddHeaderField("X-HomePageUrl", contact.HomePageUrl)
                                    EmailObj.AddHeaderField("X-ContactType", contact.ContactType)
                                    EmailObj.AddHeaderField("X-Capabilities", contact.Capabilities)
                                    EmailObj.AddHeaderField("X-CapabilityString", contact.CapabilityString)
                                    EmailObj.AddHeaderField("X-AttributionString", contact.AttributionString)
                                    attachFilespec = String.Empty
                                    If contact.EmailAddresses IsNot Nothing Then
                                        For Each emailAddrItem As String In contact.EmailAddresses
                                            If attachFilespec.Length = 0 Then
                                                attachFilespec = emailAddrItem
                                            Else
                                                attachFilespec = attachFilespec & "," & emailAddrItem
                                            End If
                                        Next
                                    End If
                                    EmailObj.AddHeaderField("X-EmailAddresses", attachFilespec)
                                    attachFilespec = String.Empty
                                    If contact.InstantMessageAddresses IsNot Nothing Then
                                        For Each imAddrItem As String In contact.InstantMessageAddresses
                                            If attachFilespec.Length = 0 Then
                                                attachFilespec = imAddrItem
                                            Else
                                                attachFilespec = attachFilespec & "," & imAddrItem
                                            End If
                                        Next
                                    End If
                                    EmailObj.AddHeaderField("X-InstantMessageAddresses", attachFilespec)
                                    EmailObj.AddHeaderField("X-Activity", contact.Activity)
                                    EmailObj.AddHeaderField("X-ActivityID", contact.ActivityId)
                                    attachFilespec = String.Empty
                                    If contact.CustomActivity IsNot Nothing Then
                                        For Each custActivityItem As String In contact.CustomActivity
                                            If attachFilespec.Length = 0 Then
                                                attachFilespec = custActivityItem
                                            Else
                                                attachFilespec = attachFilespec & "," & custActivityItem
                                            End If
                                        Next
                                    End If
                                    EmailObj.AddHeaderField("X-CustomActivity", attachFilespec)
                                    EmailObj.AddHeaderField("X-MeetingSubject", contact.MeetingSubject)
                                    EmailObj.AddHeaderField("X-MeetingLocation", contact.MeetingLocation)
                                    EmailObj.AddHeaderField("X-TimeZone", contact.TimeZone)
                                    EmailObj.AddHeaderField("X-TimeZoneBias", contact.TimeZoneBias)
                                    EmailObj.AddHeaderField("X-DefaultNote", contact.DefaultNote)
                                    Dim dateStr = New DateTimeOffset(contact.DefaultNotePublishedTime, TimeZoneInfo.Local.GetUtcOffset(contact.DefaultNotePublishedTime))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-DefaultNotePublishedTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    EmailObj.AddHeaderField("X-DefaultNoteType", contact.DefaultNoteType)
                                    EmailObj.AddHeaderField("X-OutOfOfficeNote", contact.OutOfOfficeNote)
                                    EmailObj.AddHeaderField("X-IsOutOfOffice", contact.IsOutOfOffice)
                                    EmailObj.AddHeaderField("X-PersonalNote", contact.PersonalNote)
                                    EmailObj.AddHeaderField("X-CurrentCalendarState", contact.CurrentCalendarState)
                                    EmailObj.AddHeaderField("X-NextCalendarState", contact.NextCalendarState)
                                    dateStr = New DateTimeOffset(contact.NextCalendarStateStartTime, TimeZoneInfo.Local.GetUtcOffset(contact.NextCalendarStateStartTime))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-NextCalendarStateStartTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    dateStr = New DateTimeOffset(contact.IdleStartTime, TimeZoneInfo.Local.GetUtcOffset(contact.IdleStartTime))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-IdleStartTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    EmailObj.AddHeaderField("X-SourceNetwork", contact.SourceNetwork)
                                    dateStr = New DateTimeOffset(DateTime.Now, TimeZoneInfo.Local.GetUtcOffset(DateTime.Now))
                                    ' Compose the date string in the old style
                                    EmailObj.AddHeaderField("X-StatusChangedTime", dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    Dim Tip1 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_MessageFrom Is Nothing OrElse Tooltips.TipText_Message_MessageFrom = String.Empty, "Message from", Tooltips.TipText_Message_MessageFrom)
                                    Dim Tip2 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_TheUser Is Nothing OrElse Tooltips.TipText_Message_TheUser = String.Empty, "The user", Tooltips.TipText_Message_TheUser)
                                    Dim Tip3 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_From Is Nothing OrElse Tooltips.TipText_Message_From = String.Empty, "From", Tooltips.TipText_Message_From)
                                    Dim Tip4 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_To Is Nothing OrElse Tooltips.TipText_Message_To = String.Empty, "To", Tooltips.TipText_Message_To)
                                    Dim Tip5 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_At Is Nothing OrElse Tooltips.TipText_Message_At = String.Empty, "At", Tooltips.TipText_Message_At)
                                    Dim Tip6 = If(Tooltips Is Nothing OrElse Tooltips.TipText_Message_ChangedTheirStatus Is Nothing OrElse Tooltips.TipText_Message_ChangedTheirStatus = String.Empty, "changed their status", Tooltips.TipText_Message_ChangedTheirStatus)
                                    EmailObj.AddPlainTextAlternativeBody(Tip1 & " Email2DB Lync Client ... " & vbCrLf & vbCrLf & Tip2 & " " & contact.DisplayName & " " & Tip6 & " - " & vbCrLf & vbCrLf &
                                                                         Tip3 & " '" & contact.LastActivity & "'" & vbCrLf &
                                                                        Tip4 & " '" & contact.Activity & "'" & vbCrLf & Tip5 & " " & dateStr.ToString("s") & " " & dateStr.ToString("zzz"))
                                    Dim MimeMsg As String = EmailObj.GetMime
                                    WriteToLogFile("New MIME Created ... " & vbCrLf & vbCrLf & MimeMsg)
                                    ' add the message
                                    If (MimeMsg.Length > 0) And (Not Em2DbAccount = String.Empty) And (Not Em2DbTrigger = String.Empty) Then
                                        svc.AddMessage(Email2DBCore.Email2DB.Core.Server.Username,
                                                            Email2DBCore.Email2DB.Core.Server.Password,
                                                            Em2DbAccount,
                                                            Em2DbTrigger,
                                                            MimeMsg)
                                    End If
                                End If
                            End If
                        End If
                        NamehashAgent = Nothing
                    End If
                Catch ex As IO.InvalidDataException
                    Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "A Lync User changed their status but the report to Email2Db failed due to a 'System.IO.InvalidDataException'", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.SelfContact_ContactInformationChanged", .ExceptionDetail = ex}
                    m_EventAgg.Publish(ex2)
                Catch ex As Exception
                    Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "A Lync User changed their status but the report to Email2Db failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.SelfContact_ContactInformationChanged", .ExceptionDetail = ex}
                    m_EventAgg.Publish(ex2)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Attached in the constructor to the search helper's SearchFailed event. It asks the
        ''' worker to cancel, waits, then logs a generic error. The Handles-based
        ''' m_ContactSearch_SearchFailed logs the helper's own message for the same event.
        ''' </summary>
        Private Sub Search_SearchException(source As Object, data As SearchFailedEventArgs)
            ' CancelAsync only sets CancellationPending. DoWork checks it after DoContactsSearch
            ' returns, which routes RunWorkerCompleted to its cancelled branch.
            LyncBgWorker.CancelAsync()
            ' The 5 second wait blocks whichever thread raised SearchFailed.
            Thread.Sleep(5000)
            Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The search for contacts for the logged in Lync user failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.Search_SearchException", .ExceptionDetail = Nothing}
            m_EventAgg.Publish(ex2)
        End Sub
#End Region
#Region "Background Workers"
        ''' <summary>
        ''' Runs the contact search on the worker thread. It sets the busy state and status, then
        ''' marks cancellation if a search failure requested it, and finally reports the found count
        ''' as progress.
        ''' </summary>
        Private Sub LyncBgWorker_DoWork(sender As Object, e As DoWorkEventArgs)
            Try
                If Application.Current.Dispatcher.CheckAccess Then
                    Mouse.OverrideCursor = Cursors.Wait
                Else
                    Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Cursors.Wait))
                End If

                ' IsBusy is set from the worker thread here, before the search starts.
                IsBusy = True
                SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.Caption_Label_FindingContacts Is Nothing OrElse Tooltips.Caption_Label_FindingContacts = String.Empty, "Finding Contacts - Please wait...", Tooltips.Caption_Label_FindingContacts))
                DoContactsSearch()

                ' e.Cancel makes RunWorkerCompleted see Cancelled and take its cleanup path
                ' instead of building the contact list.
                If LyncBgWorker.CancellationPending = True Then
                    e.Cancel = True
                End If
                ' text to report progress here
                Thread.Sleep(1000)
                ' The found count is passed as the progress value. ProgressChanged ignores it and
                ' only refreshes the status text.
                If Not ContactSearch Is Nothing Then
                    If Not ContactSearch.Contacts Is Nothing Then
                        LyncBgWorker.ReportProgress(ContactSearch.Contacts.Count)
                    End If
                End If
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The background worker 'DoWork' failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.LyncBgWorker_DoWork", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub
        ''' <summary>
        ''' Turns the search results into the displayed contact list on the UI thread and hooks
        ''' their presence events. It also takes the first activity snapshot and, when message
        ''' processing is on, hands the contacts to the conversation helper. Both branches end by
        ''' clearing SuppressEvents, IsBusy and the wait cursor.
        ''' </summary>
        Private Sub LyncBgWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
            Try
                WriteToLogFile("All contacts found.")
                ' A cancelled run, for example after a search failure, empties UserContacts,
                ' resets the cursor, IsBusy and SuppressEvents, and returns.
                If e.Cancelled = True Then
                    ' Clearing the status text and the contact list leaves the view empty after a
                    ' failed search.
                    SetStatusText("")
                    UserContacts.Clear()
                    SuppressEvents = False
                    If Application.Current.Dispatcher.CheckAccess Then
                        Mouse.OverrideCursor = Nothing
                    Else
                        Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Nothing))
                    End If
                    IsBusy = False
                    CommandManager.InvalidateRequerySuggested()
                    Exit Sub
                Else
                    If LyncBgWorker.WorkerSupportsCancellation Then
                        LyncBgWorker.CancelAsync()
                    End If

                    ' Excludes the user by passing their display name as ContactToExclude, using
                    ' the substring rule of PopulateContactItemWithContactList.
                    Dim tmpBuildOfContactItems = PopulateContactItemWithContactList(ContactSearch.Contacts, SelfContact.DisplayName, SelfContact.PrimaryEmail, SelfContact.DisplayName)
                    For Each contactItem As ContactItem In tmpBuildOfContactItems
                        If Not contactItem.Contact Is Nothing Then
                            ' Remove-then-add keeps exactly one handler per contact if the same
                            ' Contact object was hooked by an earlier run.
                            RemoveHandler contactItem.Contact.ContactInformationChanged, AddressOf Contact_ContactInformationChanged
                            AddHandler contactItem.Contact.ContactInformationChanged, AddressOf Contact_ContactInformationChanged
                        End If
                    Next
                    ' The snapshot is taken right after the list is assigned, so the first change
                    ' for each contact compares with its state at load time.
                    UserContacts = tmpBuildOfContactItems
                    HistoricContacts = (From x As ContactItem In UserContacts
                                        Select x.Clone).Cast(Of ContactItem).ToList

                    ' Events stay suppressed until the list and snapshot exist, because the
                    ' contact handler needs both to find the item and its previous activity.
                    SuppressEvents = False
                    ' "1.ToString" binds first, so the count shown is Count minus one: 25 contacts
                    ' found display as "Found 24 Contacts".
                    SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.Caption_Label_Found Is Nothing OrElse Tooltips.Caption_Label_Found = String.Empty, "Found", Tooltips.Caption_Label_Found) & " " & ContactSearch.Contacts.Count - 1.ToString & " " & If(Tooltips Is Nothing OrElse Tooltips.Caption_Label_Contacts Is Nothing OrElse Tooltips.Caption_Label_Contacts = String.Empty, "Contacts", Tooltips.Caption_Label_Contacts))
                    ' set current availability
                    If Not Conversation Is Nothing Then
                        ' build a list of contacts
                        Dim listOfContacts As New List(Of ContactItem)
                        ' The conversation helper receives clones of every contact plus a clone of
                        ' the user. PollTimer_Tick matches incoming recipients against this list,
                        ' so the user can be a recipient too.
                        listOfContacts = (From x As ContactItem In UserContacts
                                          Select x.Clone).Cast(Of ContactItem).ToList
                        listOfContacts.Add(SelfContact.Clone)
                        Conversation.Contacts = listOfContacts
                    End If
                    If Application.Current.Dispatcher.CheckAccess Then
                        Mouse.OverrideCursor = Nothing
                    Else
                        Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Nothing))
                    End If

                    IsBusy = False
                    CommandManager.InvalidateRequerySuggested()
                End If
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The background worker 'RunWorkerCompleted' failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.LyncBgWorker_RunWorkerCompleted", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub
        ''' <summary>
        ''' Refreshes the "Finding Contacts" status text; the progress value is not used.
        ''' </summary>
        Private Sub LyncBgWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
            Try
                SetStatusText(If(Tooltips Is Nothing OrElse Tooltips.Caption_Label_FindingContacts Is Nothing OrElse Tooltips.Caption_Label_FindingContacts = String.Empty, "Finding Contacts - Please wait...", Tooltips.Caption_Label_FindingContacts))
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The background worker 'ProgressChanged' failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.LyncBgWorker_ProgressChanged", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ex2)
            End Try
        End Sub
#End Region
#Region "Timers"
        ''' <summary>
        ''' Second stage of the monitoring test, fired once 15 seconds after DoMonitorTest. It
        ''' republishes the saved availability, which raises another self change event, then ends
        ''' the test whether or not the publish began.
        ''' </summary>
        Private Sub DoMonitorTestStateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' Get the existing availability
            ' test against that existing setting
            Dim publishedStates As New Dictionary(Of PublishableContactInformationType, Object) From {{PublishableContactInformationType.Availability, m_OriginalAvailability}}
            ' The array layout matches the first stage, because PublicationCallback reads element
            ' 0 as Self.
            Dim stateObj = "Test Availability - Second Stage"
            Dim asyncState As Array = New Object() {LocalClient.Self, CObj(stateObj)}
            Try
                '"Trigger an availability change"
                LocalClient.Self.BeginPublishContactInformation(publishedStates, AddressOf PublicationCallback, asyncState)
            Catch ex As System.Runtime.InteropServices.COMException
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The Lync Client attempted to begin publishing contact information and failed due to a COMException", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMonitorTestStateTimer_Tick", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ex2)
            Catch ex As ArgumentException
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The Lync Client attempted to begin publishing contact information and failed due to an ArgumentException", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMonitorTestStateTimer_Tick", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ex2)
            Catch ex As Exception
                Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "The Lync Client attempted to begin publishing contact information and failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.DoMonitorTestStateTimer_Tick", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ex2)
            End Try

            ' Cleanup runs after the publish attempt on every path, so a failed restore still
            ' frees the buttons and the cursor.
            IsBusy = False
            DoMonitorTestStateTimer.Stop()
            If Application.Current.Dispatcher.CheckAccess Then
                Mouse.OverrideCursor = Nothing
            Else
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Nothing))
            End If

            SetStatusText("")
            CommandManager.InvalidateRequerySuggested()
        End Sub
        ''' <summary>
        ''' Runs on the dispatcher thread at each poll interval while message processing is on. It
        ''' fetches one message, lengthens the interval when the queue is idle, parses the MIME
        ''' text, and starts a Lync conversation with the matched contact. During a message test it
        ''' then ends the test.
        ''' </summary>
        Private Sub PollTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
            If MessageProcessing Then
                ' have we got someone in the conversation object
                If Conversation Is Nothing Then
                    ' The tick exits before any cleanup when no conversation helper exists, so a
                    ' message test only finishes after StartMessageProcessing has run.
                    Exit Sub
                End If
                ' Get a message from Email2DB (HTTP JSON call)
                Dim msgBody As String = HttpGet()
                ' Holds the display name of the matched recipient; it stays empty when nobody
                ' matches, and then no conversation starts.
                Dim ObsContact As String = ""

                Try
                    ' HttpGet returns text starting "An error occurred" on failure, and the page
                    ' answers "Error:..." when it refuses the request. That branch does nothing
                    ' here but still reaches the test-message cleanup below. "No
                    ' Messages" returns early, so a message test keeps polling until something
                    ' else comes back.
                    If msgBody.Contains("An error occurred") OrElse msgBody.StartsWith("Error:") Then
                    ElseIf msgBody.Contains("No Messages") Then
                        ' Back-off on an idle queue. The 10th and 20th empty poll add 2x and 4x
                        ' the current interval. With PollInterval = 10: 10 s becomes 30 s, then
                        ' 30 + 4*30 = 150 s. The interval returns to PollInterval on the next real
                        ' message.
                        If PollCount = 10 Then
                            PollTimer.Interval = PollTimer.Interval.Add(TimeSpan.FromSeconds(2 * PollTimer.Interval.TotalSeconds))
                        End If
                        If PollCount = 20 Then
                            PollTimer.Interval = PollTimer.Interval.Add(TimeSpan.FromSeconds(4 * PollTimer.Interval.TotalSeconds))
                        End If
                        ' The count keeps rising after 20, so the interval grows only at the 10th
                        ' and 20th empty poll.
                        PollCount += 1
                        Exit Sub
                    Else
                        ' Any real message resets both the idle counter and the interval.
                        PollCount = 0
                        PollTimer.Interval = New TimeSpan(0, 0, PollInterval)
                        ' Parses into the shared Mime object, so state from the previous message
                        ' is replaced.
                        MimeMsg.LoadMime(msgBody)
                        Dim MimeFilename As String = ""
                        Dim MimeSubject As String = ""
                        Dim MimeTextBody As String = ""
                        Dim MimeAttach As Byte() = Nothing

                        ' Header values are read by position: 6 and 7 for a multipart message, 7
                        ' and 8 for a single part. Part 0 is the text and part 1 is the
                        ' attachment.
                        If MimeMsg.IsMultipart Then
                            MimeSubject = MimeMsg.GetHeaderFieldValue(6) ' this should get the subject
                            MimeFilename = MimeMsg.GetHeaderFieldValue(7) ' the display name of the recipient

                            Dim MimePartText As Chilkat.Mime = MimeMsg.GetPart(0)
                            Dim MimePartAttach As Chilkat.Mime = MimeMsg.GetPart(1)

                            If Not MimePartText Is Nothing Then
                                MimeTextBody = MimePartText.GetEntireBody
                            End If
                            If Not MimePartAttach Is Nothing Then
                                ' The attachment's name and the Temp folder under the core data
                                ' path are handed to the helper, along with the binary body taken
                                ' below.
                                Conversation.Filename = MimePartAttach.Filename
                                Conversation.Path = Email2DBCore.Email2DB.Core.DDFPath & "\Temp\"
                                MimeAttach = MimePartAttach.GetBodyBinary
                            End If
                        Else
                            ' A single-part message clears the attachment name and path so the
                            ' previous message's attachment is not reused.
                            Conversation.Filename = ""
                            Conversation.Path = ""
                            MimeSubject = MimeMsg.GetHeaderFieldValue(7) ' this should get the subject
                            MimeFilename = MimeMsg.GetHeaderFieldValue(8) ' the display name of the recipient
                            ' GetBodyEncoded returns the body in its transfer encoding, while a
                            ' multipart text part is read with GetEntireBody.
                            MimeTextBody = MimeMsg.GetBodyEncoded
                        End If

                        ' A recipient containing "@" is matched against PrimaryEmail, anything
                        ' else against DisplayName. With no match FirstOrDefault yields Nothing
                        ' and ObsContact stays empty.
                        If MimeFilename.Contains("@") Then
                            Dim LyncContact As ContactItem = (From c In Conversation.Contacts
                                        Where c.PrimaryEmail = MimeFilename).FirstOrDefault
                            If Not LyncContact Is Nothing Then
                                ObsContact = LyncContact.DisplayName
                            End If
                        Else
                            Dim NamedContact As ContactItem = (From c In Conversation.Contacts
                                        Where c.DisplayName = MimeFilename).FirstOrDefault
                            If Not NamedContact Is Nothing Then
                                ObsContact = NamedContact.DisplayName
                            End If
                        End If
                        ' The conversation starts only when a recipient matched; the attachment
                        ' bytes are Nothing for a single-part message.
                        If ObsContact.Length > 0 Then
                            Conversation.StartConversation(ObsContact, MimeTextBody, MimeAttach)
                        End If
                    End If

                    ' Reached after an error reply and after a delivered message, but not after
                    ' "No Messages", which exits above.
                    If m_IsTestMsg Then
                        PollTimer.Stop()
                        IsBusy = False
                        CommandManager.InvalidateRequerySuggested()
                        SetStatusText("")
                        If Application.Current.Dispatcher.CheckAccess Then
                            Mouse.OverrideCursor = Nothing
                        Else
                            Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Action(Sub() Mouse.OverrideCursor = Nothing))
                        End If

                        ' Detaching the handler means a later restart of this timer would no
                        ' longer poll.
                        RemoveHandler PollTimer.Tick, AddressOf PollTimer_Tick
                        m_IsTestMsg = False
                    End If
                Catch ex As Exception
                    Dim ex2 As New ErrorLogEvent With {.ErrorMessage = "An attempt was made to collect messages for Lync to process from the logged Email2DB server and failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.PollTimer_Tick", .ExceptionDetail = Nothing}
                    m_EventAgg.Publish(ex2)
                End Try
            End If
        End Sub
#End Region
#Region "HelperEvents"
        ''' <summary>
        ''' Forwards the search helper's own error message to the aggregator. It runs alongside
        ''' Search_SearchException for the same event.
        ''' </summary>
        Private Sub m_ContactSearch_SearchFailed(Sender As Object, e As SearchFailedEventArgs) Handles m_ContactSearch.SearchFailed
            Dim PassEx As New ErrorLogEvent With {.ErrorMessage = e.ErrorMessage, .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.ContactSearch_SearchFailed", .ExceptionDetail = Nothing}
            m_EventAgg.Publish(PassEx)
        End Sub
        ''' <summary>
        ''' Forwards the conversation helper's own error message to the aggregator.
        ''' </summary>
        Private Sub m_Conversation_ConversationFailed(Sender As Object, e As ConversationFailedEventArgs) Handles m_Conversation.ConversationFailed
            Dim PassEx As New ErrorLogEvent With {.ErrorMessage = e.ErrorMessage, .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.Conversation_ConversationFailed", .ExceptionDetail = Nothing}
            m_EventAgg.Publish(PassEx)
        End Sub
#End Region
#Region "Lync Helper Functions"
        ''' <summary>
        ''' Reads one contact field and turns every exception into Nothing. This is what lets
        ''' LocateContactItemForUpdate read dozens of fields without one missing value aborting the
        ''' whole update.
        ''' </summary>
        Private Function GetInfo(ByVal contactInfotype As ContactInformationType, ByVal LyncContact As Contact) As Object
            Try
                Return LyncContact.GetContactInformation(contactInfotype)
            Catch ex As ItemNotFoundException
                Return Nothing
            Catch ex As ItemAlreadyExistException
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Completes an asynchronous client initialization. Element 0 of the state array must be
        ''' the LyncClient that began it, and a failure is logged rather than thrown.
        ''' </summary>
        Private Sub ClientInitializeCallback(ar As IAsyncResult)
            Try
                If ar.IsCompleted Then
                    Dim objs As Array = DirectCast(ar.AsyncState, Array)
                    'Proceed with spinning off the worker thread for handling the queued IMs and end invoke on the client.
                    DirectCast(objs.GetValue(0), LyncClient).EndInitialize(ar)
                End If
            Catch ex As Exception
                Dim ClientInitEx As New ErrorLogEvent With {.ErrorMessage = "A Lync Client initialization result failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.ClientInitializeCallback", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(ClientInitEx)
            End Try
        End Sub
        ''' <summary>
        ''' Completes both stages of the monitoring test's publish by casting element 0 of the state
        ''' array back to Self. A failed publish is logged, and the test still ends through the
        ''' timer tick.
        ''' </summary>
        Private Sub PublicationCallback(ar As IAsyncResult)
            Try
                If ar.IsCompleted Then
                    ' Get the saved state object
                    Dim objs As Array = DirectCast(ar.AsyncState, Array)
                    ' Complete the publication
                    DirectCast(objs.GetValue(0), Self).EndPublishContactInformation(ar)

                End If
            Catch ex As Exception
                Dim pubEx As New ErrorLogEvent With {.ErrorMessage = "A Lync Client publication of contact information result failed due to an Exception", .ErrorNumber = 0, .ErrorSection = "ContactsViewModel.PublicationCallback", .ExceptionDetail = Nothing}
                m_EventAgg.Publish(pubEx)
            End Try
        End Sub

#End Region
    End Class
End Namespace
