// Plain stand-in for Microsoft.Lync.Model.Conversation and .Sharing of the Lync client SDK: conversations
// held in memory; participants join at once, messages and shared files are accepted and go nowhere.
using System;
using System.Collections.Generic;
using System.Threading;
using Microsoft.Lync.Model.Conversation.Sharing;

namespace Microsoft.Lync.Model.Conversation
{
    public enum ModalityTypes { None = 0, InstantMessage = 1, AudioVideo = 2, ContentSharing = 16 }
    public enum ModalityState { Invalid, Disconnected, Connecting, Notified, Joining, Connected, Suspended, Disconnecting }
    public enum ModalityAction { Connect, Disconnect, RejectInvitation, SendInstantMessage, Accept, CreateShareableNativeFileOnlyContent }
    public enum InstantMessageContentType { PlainText, Html, RichText, Gif, Ink }
    public enum ConversationState { Inactive, Active, Parked, Terminated }
    public enum ConversationAction { AddParticipant, RemoveParticipant, End }

    public class ModalityStateChangedEventArgs : EventArgs
    {
        internal ModalityStateChangedEventArgs(ModalityState o, ModalityState n) { OldState = o; NewState = n; }
        public ModalityState OldState { get; }
        public ModalityState NewState { get; }
    }
    public class ConversationManagerEventArgs : EventArgs
    {
        internal ConversationManagerEventArgs(Conversation c) { Conversation = c; }
        public Conversation Conversation { get; }
    }
    public class ParticipantCollectionChangedEventArgs : EventArgs
    {
        internal ParticipantCollectionChangedEventArgs(Participant p) { Participant = p; }
        public Participant Participant { get; }
    }

    public class Modality
    {
        private ModalityState state = ModalityState.Disconnected;
        public ModalityState State => state;
        public event EventHandler<ModalityStateChangedEventArgs> ModalityStateChanged;
        public virtual bool CanInvoke(ModalityAction action) => action == ModalityAction.Connect ? state != ModalityState.Connected : state == ModalityState.Connected;
        /// <summary>
        /// Unlike the client, the state jumps straight to Connected in one ModalityStateChanged
        /// event, and the callback runs before BeginConnect returns.
        /// </summary>
        public IAsyncResult BeginConnect(AsyncCallback cb, object state) { Move(ModalityState.Connected); return Done.Call(cb, state); }
        public void EndConnect(IAsyncResult ar) { }
        internal void Move(ModalityState n)
        {
            var o = state;
            state = n;
            ModalityStateChanged?.Invoke(this, new ModalityStateChangedEventArgs(o, n));
        }
    }

    public class InstantMessageModality : Modality
    {
        public override bool CanInvoke(ModalityAction action) => action == ModalityAction.SendInstantMessage || base.CanInvoke(action);
        /// <summary>
        /// The message goes nowhere, and the callback runs at once.
        /// </summary>
        public IAsyncResult BeginSendMessage(IDictionary<InstantMessageContentType, string> formattedMessage, AsyncCallback cb, object state) => Done.Call(cb, state);
        public void EndSendMessage(IAsyncResult ar) { }
    }

    public class Participant
    {
        internal Participant(Contact c, bool self)
        {
            Contact = c;
            IsSelf = self;
            Modalities = new Dictionary<ModalityTypes, Modality> { { ModalityTypes.InstantMessage, new InstantMessageModality() }, { ModalityTypes.ContentSharing, new ContentSharingModality() } };
        }
        public Contact Contact { get; }
        public bool IsSelf { get; }
        public IDictionary<ModalityTypes, Modality> Modalities { get; }
    }

    public class Conversation
    {
        internal Conversation() { }
        public ConversationState State { get; private set; } = ConversationState.Active;
        public IDictionary<ModalityTypes, Modality> Modalities { get; } = new Dictionary<ModalityTypes, Modality> { { ModalityTypes.InstantMessage, new InstantMessageModality() }, { ModalityTypes.ContentSharing, new ContentSharingModality() } };
        public IList<Participant> Participants { get; } = new List<Participant>();
        public event EventHandler<ParticipantCollectionChangedEventArgs> ParticipantAdded;
        /// <summary>
        /// The action is ignored: every action is allowed until End, while the client decides by
        /// action and state.
        /// </summary>
        public bool CanInvoke(ConversationAction action) => State != ConversationState.Terminated;
        public Participant AddParticipant(Contact contact)
        {
            var p = new Participant(contact, false);
            Participants.Add(p);
            ParticipantAdded?.Invoke(this, new ParticipantCollectionChangedEventArgs(p));
            return p;
        }
        internal ConversationManager Manager;
        public void End() { State = ConversationState.Terminated; Manager?.Removed(this); }
    }

    public class ConversationManager
    {
        public IList<Conversation> Conversations { get; } = new List<Conversation>();
        public event EventHandler<ConversationManagerEventArgs> ConversationAdded;
        public event EventHandler<ConversationManagerEventArgs> ConversationRemoved;

        // As with the client, ConversationAdded comes after AddConversation has returned.
        public Conversation AddConversation()
        {
            var c = new Conversation { Manager = this };
            Conversations.Add(c);
            ThreadPool.QueueUserWorkItem(_ => { Thread.Sleep(100); ConversationAdded?.Invoke(this, new ConversationManagerEventArgs(c)); });
            return c;
        }
        internal void Removed(Conversation c)
        {
            Conversations.Remove(c);
            ConversationRemoved?.Invoke(this, new ConversationManagerEventArgs(c));
        }
    }
}

namespace Microsoft.Lync.Model.Conversation.Sharing
{
    public enum ShareableContentType { Whiteboard, PowerPoint, NativeFile }

    public class ShareableContent
    {
        internal ShareableContent(string title, string path) { Title = title; Path = path; }
        public string Title { get; }
        public string Path { get; }
        /// <summary>
        /// Nothing is uploaded: the result only says whether the file exists, while the client
        /// sends the content into the conversation.
        /// </summary>
        public bool Upload() => System.IO.File.Exists(Path);
    }

    public class ContentSharingModality : Modality
    {
        public override bool CanInvoke(ModalityAction action) => action == ModalityAction.RejectInvitation || base.CanInvoke(action);
        public IAsyncResult BeginCreateContentFromFile(ShareableContentType type, string title, string path, bool shareWithAllParticipants, AsyncCallback cb, object state)
            => Done.Call(cb, state, new ShareableContent(title, path));
        public ShareableContent EndCreateContentFromFile(IAsyncResult ar) => (ShareableContent)((Done)ar).Result;
        public ShareableContent EndCreateContent(IAsyncResult ar) => (ShareableContent)((Done)ar).Result;
    }
}
