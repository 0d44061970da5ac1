' Starts an instant-message conversation through the Lync client SDK with one or more contacts,
' sends one text message, and can upload a byte attachment into the conversation's content-sharing
' modality. StartConversation stores the message, writes any attachment to disk, resolves the
' recipients to Lync contacts and creates the conversation. The rest is driven by SDK events in
' this order: ConversationAdded adds the participants, ParticipantAdded sends the message, and
' SendMessageCallback starts the upload. Every failure, whether synchronous or in a callback, is
' reported through the ConversationFailed event rather than thrown to the caller. EndConversation,
' ConversationRemoved and Dispose detach the handlers that the other steps attach.
Namespace Helpers
''' <summary>
''' Holds the state for one conversation at a time. Each StartConversation call overwrites the
''' fields used by the previous one, so a single instance drives only one conversation at once.
''' Client and Contacts must be set before StartConversation is called.
''' </summary>
Public Class LyncConversationHelper
    Implements IDisposable

#Region "Members"

    ''' <summary>
    ''' Recipient text exactly as passed in. It may hold several display names separated by
    ''' semicolons.
    ''' </summary>
    Private m_Participant As String
    Private m_Message As String
    Private m_lyncClient As Microsoft.Lync.Model.LyncClient
    Private m_lyncAuto As Microsoft.Lync.Model.Extensibility.Automation
    Private m_Contacts As List(Of Models.ContactItem)
    ''' <summary>
    ''' Display names split out of m_Participant. Each name must match a ContactItem.DisplayName in
    ''' Contacts.
    ''' </summary>
    Private m_Participants As List(Of String)
    ''' <summary>
    ''' Lync contacts resolved from m_Participants, in the same order. ConversationAdded adds them
    ''' to the conversation.
    ''' </summary>
    Private m_ParticipantsContact As List(Of Microsoft.Lync.Model.Contact)
    Private m_Conversation As Microsoft.Lync.Model.Conversation.Conversation
    Private m_ContentSharingModality As Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality
    Private m_ShareableContent As Microsoft.Lync.Model.Conversation.Sharing.ShareableContent
    Private m_Filename As String
    Private m_Path As String
    Private m_HasAttachment As Boolean
    ''' <summary>
    ''' Full path of the file written from the attachment bytes. UploadAFile reads the file back
    ''' from this path.
    ''' </summary>
    Private m_AttachmentFile As String
    ''' <summary>
    ''' Makes sure m_Message is sent at most once per StartConversation call, even though
    ''' ParticipantAdded fires for every participant.
    ''' </summary>
    Private m_MessageSent As Boolean

    ''' <summary>
    ''' Set to True only after EndConnect succeeds in BeginConnectCallback. It is reset when a
    ''' conversation starts or is removed.
    ''' </summary>
    Private m_IsCSMActive As Boolean
    Private m_ErrorMessage As String

    Private m_ConversationMngr As Microsoft.Lync.Model.Conversation.ConversationManager
    Private m_ConversationWnd As Microsoft.Lync.Model.Extensibility.ConversationWindow

#End Region

    ''' <summary>
    ''' Call starts to initialize the IM dialog.
    ''' </summary>
    ''' <param name="Participant"> The ESP Account of the recipient.</param>
    ''' <param name="MessageText">The default message to include with the IM</param>
    Public Sub StartConversation(Participant As String, MessageText As String, Optional AttachmentBytes As Byte() = Nothing)
        Try
            ' With no client the call returns silently, and ConversationFailed is not raised.
            If Me.Client Is Nothing Then
                Exit Sub
            End If
            m_Participant = Participant
            m_Message = MessageText
            ' Per-conversation flags are reset here so state from an earlier conversation does not
            ' carry over.
            m_IsCSMActive = False
            m_MessageSent = False
            m_ConversationMngr = Client.ConversationManager

            'Create the file to transmit
            Me.HasAttachment = False
            ' Nothing means no attachment. An empty array still counts as an attachment and
            ' produces a zero-length file.
            If AttachmentBytes IsNot Nothing Then
                Me.HasAttachment = True
                ' A Nothing or empty Path or Filename takes the fallback branch.
                ' Path and Filename are joined without a separator, so Path must already end with
                ' one.
                If Not String.IsNullOrEmpty(Path) AndAlso Not String.IsNullOrEmpty(Filename) Then
                    m_AttachmentFile = Path & Filename
                    ' WriteAllBytes does not create missing folders, and it replaces an existing
                    ' file of the same name. An IO failure goes to the Catch below and is reported
                    ' through ConversationFailed.
                    IO.File.WriteAllBytes(m_AttachmentFile, AttachmentBytes)
                Else
                    ' The fallback file name is built from the current UTC time down to the
                    ' second. Two attachments written in the same second therefore share a name,
                    ' and the second write replaces the first. The Email2DB\Temp folder under the
                    ' user's application data must already exist.
                    m_AttachmentFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Email2DB\Temp\" & Format(DateTime.UtcNow, "yyyyMMdd_HHmmss") & ".bin"
                    IO.File.WriteAllBytes(m_AttachmentFile, AttachmentBytes)
                End If
            End If

            ' Each handler is removed before it is added, so calling StartConversation several
            ' times on one instance leaves exactly one subscription. In Visual Basic,
            ' RemoveHandler for a delegate that was never attached does nothing.
            RemoveHandler m_lyncClient.StateChanged, AddressOf ConversationEngine_ClientStateChanged
            RemoveHandler m_ConversationMngr.ConversationAdded, AddressOf ConversationEngine_ConversationAdded
            RemoveHandler m_ConversationMngr.ConversationRemoved, AddressOf ConversationEngine_ConversationRemoved
            AddHandler m_lyncClient.StateChanged, AddressOf ConversationEngine_ClientStateChanged
            AddHandler m_ConversationMngr.ConversationAdded, AddressOf ConversationEngine_ConversationAdded
            AddHandler m_ConversationMngr.ConversationRemoved, AddressOf ConversationEngine_ConversationRemoved

            m_Participants = New List(Of String)
            ' For example, "X;Y" becomes the list X, Y. A trailing semicolon, as in "X;", adds an
            ' empty entry, and that entry matches no contact.
            If InStr(m_Participant, ";") > 0 Then
                Dim Participants As String() = Split(m_Participant, ";")
                m_Participants = Participants.ToList
            Else
                m_Participants.Add(m_Participant)
            End If

            m_ParticipantsContact = New List(Of Microsoft.Lync.Model.Contact)
            For Each cn In m_Participants
                ' Names are matched exactly against DisplayName. If no item matches, Item is
                ' Nothing, and reading Item.Contact throws. That exception goes to the Catch
                ' below, before any conversation is created.
                Dim Item As Models.ContactItem = Contacts.Where(Function(con) con.DisplayName = cn).FirstOrDefault
                Dim ParticipantContact As Microsoft.Lync.Model.Contact = Client.ContactManager.GetContactByUri(Item.Contact.Uri)
                m_ParticipantsContact.Add(ParticipantContact)
            Next

            ' AddConversation raises ConversationAdded. That handler adds the participants, and
            ' the rest of the flow continues from there.
            m_Conversation = m_ConversationMngr.AddConversation()
        Catch ex As Exception
            ' Any failure here is handed to subscribers through ConversationFailed instead of
            ' being thrown. The caller cannot tell success from failure by the return alone.
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = ex.Message
            args.ErrorException = ex
            Me.OnConversationFailed(args)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the conversation-level handlers that ConversationAdded attached, then ends the
    ''' conversation unless it has already terminated. The client and manager handlers stay attached
    ''' until Dispose.
    ''' </summary>
    Public Sub EndConversation()
        Try
            If m_Conversation Is Nothing Then
                Exit Sub
            End If

            ' TryCast gives Nothing rather than throwing when the modality is not a
            ' ContentSharingModality. The RemoveHandler below is then skipped.
            Dim csm As Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality = TryCast(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality)
            RemoveHandler m_Conversation.ParticipantAdded, AddressOf ConversationEngine_ParticipantAdded
            If csm IsNot Nothing Then
                RemoveHandler csm.ModalityStateChanged, AddressOf ConversationEngine_ModalityModalityStateChanged
            End If

            Me.HasAttachment = False
            ' End is only called on a live conversation. Ending it normally raises
            ' ConversationRemoved, which clears the remaining per-conversation fields.
            If m_Conversation.State <> Microsoft.Lync.Model.Conversation.ConversationState.Terminated Then
                m_Conversation.End()
            End If
        Catch ex As Exception
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = ex.Message
            args.ErrorException = ex
            Me.OnConversationFailed(args)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Setting the client also fetches the SDK Automation object. ConversationAdded returns early
    ''' while that object is Nothing.
    ''' </summary>
    Public Property Client As Microsoft.Lync.Model.LyncClient
        Get
            Return m_lyncClient
        End Get
        Set(value As Microsoft.Lync.Model.LyncClient)
            m_lyncClient = value
            m_lyncAuto = Microsoft.Lync.Model.LyncClient.GetAutomation
        End Set
    End Property
    Public Property Contacts As List(Of Models.ContactItem)
        Get
            Return m_Contacts
        End Get
        Set(value As List(Of Models.ContactItem))
            m_Contacts = value
        End Set
    End Property
    Public Property Path As String
        Get
            Return m_Path
        End Get
        Set(value As String)
            m_Path = value
        End Set
    End Property
    Public Property Filename As String
        Get
            Return m_Filename
        End Get
        Set(value As String)
            m_Filename = value
        End Set
    End Property
    Public Property HasAttachment As Boolean
        Get
            Return m_HasAttachment
        End Get
        Set(value As Boolean)
            m_HasAttachment = value
        End Set
    End Property
    Public Property ErrorMessage As String
        Get
            Return m_ErrorMessage
        End Get
        Set(value As String)
            m_ErrorMessage = value
        End Set
    End Property

#Region "Private Methods"

    ''' <summary>
    ''' Starts creating shareable content from m_Path and m_Filename joined with a backslash, and
    ''' gives it a display title of the file name plus "_" plus a new GUID. If the content-sharing
    ''' modality is still Invalid, the method only begins connecting it and creates no content on
    ''' that call. If RejectInvitation cannot be invoked, it returns without action.
    ''' CreateShareableContentCallback finishes the creation and receives the modality as its async
    ''' state. The Finally block clears m_Filename whether or not the begin call throws.
    ''' </summary>
    Private Sub AttachFile()
        Dim NewGuid As Guid = Guid.NewGuid
        Dim FileDisplayTitle As String = m_Filename & "_" & NewGuid.ToString
        Dim SpecifiedFilePath As String = m_Path & "\" & m_Filename

        If m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).State = Microsoft.Lync.Model.Conversation.ModalityState.Invalid Then
            ConnectCSM()
        ElseIf Not m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).CanInvoke(Microsoft.Lync.Model.Conversation.ModalityAction.RejectInvitation) Then
            Exit Sub
        Else
            If SpecifiedFilePath.Length > 0 Then
                Try
                    m_ContentSharingModality = m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing)
                    m_ContentSharingModality.BeginCreateContentFromFile(Microsoft.Lync.Model.Conversation.Sharing.ShareableContentType.NativeFile, FileDisplayTitle, SpecifiedFilePath, False, AddressOf CreateShareableContentCallback, m_ContentSharingModality)
                Catch ex As Microsoft.Lync.Model.InvalidStateException
                    Dim args As New ConversationFailedEventArgs
                    args.ErrorMessage = ex.Message
                    args.ErrorException = ex
                    Me.OnConversationFailed(args)
                    Exit Sub

                Catch ex As Microsoft.Lync.Model.NotInitializedException
                    Dim args As New ConversationFailedEventArgs
                    args.ErrorMessage = ex.Message
                    args.ErrorException = ex
                    Me.OnConversationFailed(args)
                    Exit Sub

                Finally
                    m_Filename = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Begins connecting the conversation's content-sharing modality when the SDK reports that
    ''' Connect can be invoked. BeginConnectCallback completes the connection and marks it active.
    ''' Only OperationException is caught here, so other exceptions propagate to the caller, such as
    ''' the handler in ParticipantAdded.
    ''' </summary>
    Private Sub ConnectCSM()
        Dim csm As Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality = m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing)
        If m_Conversation Is Nothing Then
            Exit Sub
        End If

        If m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).CanInvoke(Microsoft.Lync.Model.Conversation.ModalityAction.Connect) Then
            Try
                m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).BeginConnect(AddressOf BeginConnectCallback, Nothing)
            Catch ex As Microsoft.Lync.Model.OperationException
                Dim args As New ConversationFailedEventArgs
                args.ErrorMessage = ex.Message
                args.ErrorException = ex
                Me.OnConversationFailed(args)
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Turns the file written by StartConversation into native-file shareable content and uploads
    ''' it. This only happens when the modality reports that native-file content can be created. The
    ''' title is m_Filename plus "_" plus a new GUID, so a Nothing file name gives a title that
    ''' starts with "_".
    ''' </summary>
    Private Sub UploadAFile()
        Dim NewGuid As Guid = Guid.NewGuid
        Dim FileDisplayTitle As String = m_Filename & "_" & NewGuid.ToString
        Dim SpecifiedFilePath As String = m_AttachmentFile

        If m_Conversation Is Nothing Then
            Exit Sub
        End If

        Try
            If CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality).CanInvoke(Microsoft.Lync.Model.Conversation.ModalityAction.CreateShareableNativeFileOnlyContent) = True Then
                m_ContentSharingModality = m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing)
                ' The lambda runs later, on completion, so exceptions thrown by
                ' EndCreateContentFromFile or Upload are outside this Try. Those exceptions are
                ' not reported through ConversationFailed.
                m_ContentSharingModality.BeginCreateContentFromFile(Microsoft.Lync.Model.Conversation.Sharing.ShareableContentType.NativeFile, FileDisplayTitle, SpecifiedFilePath, True,
                                                                    Sub(ar As IAsyncResult)
                                                                        Dim UploadContent As Microsoft.Lync.Model.Conversation.Sharing.ShareableContent = m_ContentSharingModality.EndCreateContentFromFile(ar)
                                                                        FileDisplayTitle = String.Empty
                                                                        SpecifiedFilePath = String.Empty
                                                                        UploadContent.Upload()
                                                                    End Sub, Nothing)
            End If
        Catch ex As Microsoft.Lync.Model.InvalidStateException
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = ex.Message
            args.ErrorException = ex
            Me.OnConversationFailed(args)
            Exit Sub
        Catch ex As Microsoft.Lync.Model.NotInitializedException
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = ex.Message
            args.ErrorException = ex
            Me.OnConversationFailed(args)
            Exit Sub
        Finally
            SpecifiedFilePath = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the text in a content dictionary under a single content type and begins sending it on
    ''' the instant-message modality. If the modality cannot send yet, nothing is sent and no error
    ''' is raised. SendMessageCallback receives the dictionary as its async state.
    ''' </summary>
    Private Sub SendIM(ImToSend As String)
        'check if conversation accepts modality action 
        Try
            Dim textContent As IDictionary(Of Microsoft.Lync.Model.Conversation.InstantMessageContentType, String) = _
                New System.Collections.Generic.Dictionary(Of Microsoft.Lync.Model.Conversation.InstantMessageContentType, String)()

            ' The text is treated as HTML only when it contains "<", "/>" and "<html>" together.
            ' For example, "<html>a<br/>b" is sent as HTML. "<html>a</html>" is sent as plain
            ' text, because "</html>" does not contain "/>".
            If ImToSend.Contains("<") And ImToSend.Contains("/>") And ImToSend.Contains("<html>") Then
                textContent.Add(Microsoft.Lync.Model.Conversation.InstantMessageContentType.Html, ImToSend)
            Else
                textContent.Add(Microsoft.Lync.Model.Conversation.InstantMessageContentType.PlainText, ImToSend)
            End If

            If CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.InstantMessage), Microsoft.Lync.Model.Conversation.InstantMessageModality).CanInvoke(Microsoft.Lync.Model.Conversation.ModalityAction.SendInstantMessage) Then
                CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.InstantMessage), Microsoft.Lync.Model.Conversation.InstantMessageModality).BeginSendMessage(textContent, AddressOf SendMessageCallback, textContent)
            End If
        Catch ex As Exception
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = ex.Message
            args.ErrorException = ex
            Me.OnConversationFailed(args)
            Exit Sub
        End Try
    End Sub

#Region "Lync Events"

    ''' <summary>
    ''' Subscribed to the client's StateChanged event for as long as the handlers stay attached. The
    ''' handler therefore also runs between conversations.
    ''' </summary>
    Private Sub ConversationEngine_ClientStateChanged(source As Object, args As Microsoft.Lync.Model.ClientStateChangedEventArgs)
        Try
            ' After sign-in this reconnects content sharing if the modality allows it. Nothing is
            ' done while m_Conversation is Nothing. Exceptions from EndConnect inside the lambda
            ' are not caught here.
            If args.NewState = Microsoft.Lync.Model.ClientState.SignedIn AndAlso m_Conversation IsNot Nothing Then
                If m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).CanInvoke(Microsoft.Lync.Model.Conversation.ModalityAction.Connect) Then
                    CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality).BeginConnect(Sub(ar As IAsyncResult)
                                                                                                                                                                                          CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality).EndConnect(ar)
                                                                                                                                                                                      End Sub, Nothing)
                End If
            End If
        Catch ex As Exception
            Dim args_err As New ConversationFailedEventArgs
            args_err.ErrorMessage = ex.Message
            args_err.ErrorException = ex
            Me.OnConversationFailed(args_err)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' The conversation manager raises this event for every conversation the client adds, including
    ''' ones this class did not start. The Equals check keeps the handler to the conversation
    ''' created in StartConversation.
    ''' </summary>
    Private Sub ConversationEngine_ConversationAdded(source As Object, args As Microsoft.Lync.Model.Conversation.ConversationManagerEventArgs)
        If Me.Client Is Nothing Then
            Exit Sub
        End If
        If m_lyncAuto Is Nothing Then
            Exit Sub
        End If
        If m_Conversation Is Nothing Then
            Exit Sub
        End If
        If Not args.Conversation.Equals(m_Conversation) Then
            Exit Sub
        End If

        ' These subscriptions are undone in EndConversation and ConversationRemoved. Because they
        ' are added here, ParticipantAdded only fires for conversations that passed the checks
        ' above.
        AddHandler m_Conversation.ParticipantAdded, AddressOf ConversationEngine_ParticipantAdded
        AddHandler m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).ModalityStateChanged, AddressOf ConversationEngine_ModalityModalityStateChanged

        ' If AddParticipant cannot be invoked, the method returns quietly. No participant is
        ' added, and no message is sent later.
        If m_Conversation.CanInvoke(Microsoft.Lync.Model.Conversation.ConversationAction.AddParticipant) Then

            Try
                ' Contacts are added in the order they were resolved. Each addition raises
                ' ParticipantAdded, which drives the message send.
                For Each _Rec As Microsoft.Lync.Model.Contact In m_ParticipantsContact
                    If m_Conversation.Participants IsNot Nothing Then
                        m_Conversation.AddParticipant(_Rec)
                    End If
                Next
                Exit Sub

            Catch ex As Microsoft.Lync.Model.LyncClientException
                Dim args_err As New ConversationFailedEventArgs
                args_err.ErrorMessage = ex.Message
                args_err.ErrorException = ex
                Me.OnConversationFailed(args_err)
                Exit Sub
            Catch ex As Exception
                Dim args_err As New ConversationFailedEventArgs
                args_err.ErrorMessage = ex.Message
                args_err.ErrorException = ex
                Me.OnConversationFailed(args_err)
                Exit Sub
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Runs when the manager removes any conversation, and acts only on the one started here. It
    ''' detaches the conversation-level handlers and clears every per-conversation field. The
    ''' client-level handlers remain attached, so the same instance can start another conversation.
    ''' </summary>
    Private Sub ConversationEngine_ConversationRemoved(source As Object, args As Microsoft.Lync.Model.Conversation.ConversationManagerEventArgs)
        Try
            If m_Conversation Is Nothing Then
                Exit Sub
            End If
            If args.Conversation.Equals(m_Conversation) Then
                Dim csm As Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality = TryCast(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality)
                RemoveHandler m_Conversation.ParticipantAdded, AddressOf ConversationEngine_ParticipantAdded
                If csm IsNot Nothing Then
                    RemoveHandler csm.ModalityStateChanged, AddressOf ConversationEngine_ModalityModalityStateChanged
                End If

                m_IsCSMActive = False
                m_ShareableContent = Nothing
                m_ContentSharingModality = Nothing
                m_Conversation = Nothing
                ' The manager reference is cleared as well. StartConversation reads it again from
                ' Client before each use.
                m_ConversationMngr = Nothing
            End If
        Catch ex As Exception
            Dim args_err As New ConversationFailedEventArgs
            args_err.ErrorMessage = ex.Message
            args_err.ErrorException = ex
            Me.OnConversationFailed(args_err)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Raised for each participant the conversation gains, including the local user. ConnectCSM is
    ''' therefore attempted once per participant, and each participant's content-sharing modality
    ''' gets its own state handler.
    ''' </summary>
    Private Sub ConversationEngine_ParticipantAdded(source As Object, args As Microsoft.Lync.Model.Conversation.ParticipantCollectionChangedEventArgs)
        Try
            If m_Conversation Is Nothing Then
                Exit Sub
            End If

            ConnectCSM()
            AddHandler args.Participant.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).ModalityStateChanged, AddressOf ConversationEngine_ParticipantModalityStateChanged

            ' This runs for every participant added to the conversation. The local user is skipped
            ' so it does not trigger the message. m_Message is sent once per conversation, for the
            ' first other participant, and that send leads to an upload attempt in
            ' SendMessageCallback.
            If Not args.Participant.IsSelf AndAlso Not m_MessageSent Then
                ' The sender is the conversation that raised ParticipantAdded, so the cast to
                ' Conversation holds for the subscriptions made in ConversationAdded.
                Dim im As Microsoft.Lync.Model.Conversation.Conversation = CType(source, Microsoft.Lync.Model.Conversation.Conversation)


                If im.Modalities.ContainsKey(Microsoft.Lync.Model.Conversation.ModalityTypes.InstantMessage) Then
                    ' The flag is set before SendIM, so a ParticipantAdded raised while the send
                    ' is starting does not send the message a second time.
                    m_MessageSent = True
                    SendIM(m_Message)
                End If
            End If
        Catch ex As Exception
            Dim args_err As New ConversationFailedEventArgs
            args_err.ErrorMessage = ex.Message
            args_err.ErrorException = ex
            Me.OnConversationFailed(args_err)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Attached to each participant's content-sharing modality in ParticipantAdded. It tells
    ''' modality kinds apart by the runtime type name of the sender, not by a TypeOf test.
    ''' </summary>
    Private Sub ConversationEngine_ParticipantModalityStateChanged(source As Object, args As Microsoft.Lync.Model.Conversation.ModalityStateChangedEventArgs)
        Try
            If source.[GetType]().Name.Equals("InstantMessageModality") Then
                If args.NewState = Microsoft.Lync.Model.Conversation.ModalityState.Connected Then
                    Dim im As Microsoft.Lync.Model.Conversation.InstantMessageModality = TryCast(source, Microsoft.Lync.Model.Conversation.InstantMessageModality)
                End If
            End If

        Catch ex As Exception
            Dim args_err As New ConversationFailedEventArgs
            args_err.ErrorMessage = ex.Message
            args_err.ErrorException = ex
            Me.OnConversationFailed(args_err)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Attached to the conversation's content-sharing modality in ConversationAdded. Senders whose
    ''' runtime type name is anything other than ContentSharingModality return at once.
    ''' </summary>
    Private Sub ConversationEngine_ModalityModalityStateChanged(source As Object, args As Microsoft.Lync.Model.Conversation.ModalityStateChangedEventArgs)
        Try
            Select Case source.GetType().Name
                Case "ContentSharingModality"
                    Dim csm As Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality = TryCast(source, Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality)

                Case Else
                    Exit Sub
            End Select
        Catch ex As Exception
            Dim args_err As New ConversationFailedEventArgs
            args_err.ErrorMessage = ex.Message
            args_err.ErrorException = ex
            Me.OnConversationFailed(args_err)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' On Notified, this accepts the content-sharing invitation by connecting when Connect can be
    ''' invoked, and ends the connect in a lambda. Exceptions thrown inside that lambda are outside
    ''' this Try.
    ''' </summary>
    Private Sub ConversationEngine_SharingModalityStateChanged(source As Object, args As Microsoft.Lync.Model.Conversation.ModalityStateChangedEventArgs)
        Try
            If args.NewState = Microsoft.Lync.Model.Conversation.ModalityState.Notified Then
                If m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing).CanInvoke(Microsoft.Lync.Model.Conversation.ModalityAction.Connect) Then
                    CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality).BeginConnect(Sub(ar As IAsyncResult)
                                                                                                                                                                                          CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality).EndConnect(ar)
                                                                                                                                                                                      End Sub, Nothing)
                End If
            End If
        Catch ex As Exception
            Dim args_err As New ConversationFailedEventArgs
            args_err.ErrorMessage = ex.Message
            args_err.ErrorException = ex
            Me.OnConversationFailed(args_err)
            Exit Sub
        End Try
    End Sub

#Region "Callbacks"

    ''' <summary>
    ''' Completes the send that SendIM started. While the result is not yet complete, nothing
    ''' happens and EndSendMessage is not called.
    ''' </summary>
    Private Sub SendMessageCallback(ar As IAsyncResult)
        If ar.IsCompleted = True Then
            Try
                ' With an attachment, the upload starts before EndSendMessage. A send failure
                ' rethrows from EndSendMessage and is reported here, after the upload has already
                ' been started.
                If Me.HasAttachment Then
                    UploadAFile()
                End If
                CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.InstantMessage), Microsoft.Lync.Model.Conversation.InstantMessageModality).EndSendMessage(ar)
            Catch LyncEx As Microsoft.Lync.Model.LyncClientException
                Dim args As New ConversationFailedEventArgs
                args.ErrorMessage = LyncEx.Message
                args.ErrorException = LyncEx
                Me.OnConversationFailed(args)
                Exit Sub
            Catch ex As Exception
                Dim args As New ConversationFailedEventArgs
                args.ErrorMessage = ex.Message
                args.ErrorException = ex
                Me.OnConversationFailed(args)
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Completes the content creation begun in AttachFile and uploads the result. In Visual Basic,
    ''' comparing a string with = treats Nothing as equal to String.Empty, so Nothing values for
    ''' both fields select the first branch. Only the three content exceptions below are caught, and
    ''' any other exception leaves the callback unreported.
    ''' </summary>
    Private Sub CreateShareableContentCallback(ar As IAsyncResult)
        Try
            Dim csm As Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality = DirectCast(ar.AsyncState, Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality)
            If m_Filename = String.Empty AndAlso m_Path = String.Empty Then
                m_ShareableContent = m_ContentSharingModality.EndCreateContent(ar)
            Else
                m_ShareableContent = m_ContentSharingModality.EndCreateContentFromFile(ar)
                ' Clearing both fields means a later callback with no new Path and Filename takes
                ' the EndCreateContent branch.
                m_Filename = String.Empty
                m_Path = String.Empty
            End If
            m_ShareableContent.Upload()
        Catch LyncEx1 As Microsoft.Lync.Model.MaxContentsExceededException
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = LyncEx1.Message
            args.ErrorException = LyncEx1
            Me.OnConversationFailed(args)
            Exit Sub

        Catch LyncEx2 As Microsoft.Lync.Model.ContentTitleExistException
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = LyncEx2.Message
            args.ErrorException = LyncEx2
            Me.OnConversationFailed(args)
            Exit Sub

        Catch LyncEx3 As Microsoft.Lync.Model.ContentTitleInvalidException
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = LyncEx3.Message
            args.ErrorException = LyncEx3
            Me.OnConversationFailed(args)
            Exit Sub

        End Try
    End Sub

    ''' <summary>
    ''' Completes the connect begun in ConnectCSM and marks content sharing as active only when
    ''' EndConnect returns without throwing.
    ''' </summary>
    Private Sub BeginConnectCallback(ar As IAsyncResult)

        Try
            If ar.IsCompleted = True Then
                CType(m_Conversation.Modalities(Microsoft.Lync.Model.Conversation.ModalityTypes.ContentSharing), Microsoft.Lync.Model.Conversation.Sharing.ContentSharingModality).EndConnect(ar)
                m_IsCSMActive = True
            End If
        Catch ex As Exception
            Dim args As New ConversationFailedEventArgs
            args.ErrorMessage = ex.Message
            args.ErrorException = ex
            Me.OnConversationFailed(args)
            Exit Sub
        End Try
    End Sub

#End Region

#End Region
#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Guards Dispose so that the handler removal runs at most once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the client's StateChanged and the manager's ConversationAdded and
        ' ConversationRemoved handlers are detached here. Conversation-level handlers are detached
        ' by EndConversation or ConversationRemoved.
        If Not disposedValue Then
            If disposing AndAlso m_lyncClient IsNot Nothing Then
                RemoveHandler m_lyncClient.StateChanged, AddressOf ConversationEngine_ClientStateChanged
                RemoveHandler m_lyncClient.ConversationManager.ConversationAdded, AddressOf ConversationEngine_ConversationAdded
                RemoveHandler m_lyncClient.ConversationManager.ConversationRemoved, AddressOf ConversationEngine_ConversationRemoved
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) does nothing.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared in the class, so this call only follows the standard dispose
        ' pattern.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' The single channel for errors from both the public calls and the asynchronous callbacks. A
    ''' subscriber can receive it while the calling method has already returned.
    ''' </summary>
    Public Event ConversationFailed(Sender As Object, e As ConversationFailedEventArgs)

    ''' <summary>
    ''' Returns the conversation failure occured.
    ''' </summary>
    ''' <param name="e">Conversation Failed Event Args</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnConversationFailed(e As ConversationFailedEventArgs)
        ' With no subscribers, RaiseEvent does nothing, so errors go unnoticed unless something
        ' handles ConversationFailed.
        RaiseEvent ConversationFailed(Me, e)
    End Sub

#End Region

End Class
End Namespace
