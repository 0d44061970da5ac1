// Plain stand-in for the Lync client SDK (Microsoft.Lync.Model; the Lync client is a host program not
// present here). It keeps the members 002 calls and behaves like a client in UI-suppressed mode that
// signs in when credentials are submitted; it holds no contacts and sends nothing anywhere.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using Microsoft.Lync.Model.Conversation;

namespace Microsoft.Lync.Model
{
    public enum ClientState { Invalid = -1, Uninitialized, SignedOut, SigningIn, SignedIn, SigningOut, ShuttingDown, Initializing }
    public enum ContactAvailability { Invalid = -1, None = 0, Free = 3500, FreeIdle = 5000, Busy = 6500, BusyIdle = 7500, DoNotDisturb = 9500, TemporarilyAway = 12500, Away = 15500, Offline = 18500 }
    public enum ContactInformationType
    {
        Availability, Activity, ActivityId, AttributionString, Capabilities, CapabilityDetails, CapabilityString, Company,
        ContactEndpoints, ContactType, CurrentCalendarState, CustomActivity, DefaultNote, DefaultNotePublishedTime, DefaultNoteType,
        Department, Description, DisplayName, EmailAddresses, FirstName, HomePageUrl, SourceNetwork, IconUrl, IconStream,
        IdleStartTime, InstantMessageAddresses, IsOutOfOffice, LastName, LocationName, MeetingLocation, MeetingSubject,
        NextCalendarState, NextCalendarStateStartTime, Office, OutOfOfficeNote, PersonalNote, Photo, PrimaryEmail,
        Reserved1, Reserved2, Reserved3, Reserved4, Reserved5, Reserved6, Reserved7, Reserved8, Reserved9, Reserved10,
        Reserved11, Reserved12, Reserved13, Reserved14, Reserved15, TimeZone, TimeZoneBias, Title
    }
    public enum PublishableContactInformationType { Availability, PersonalNote, ActivityId, LocationName }
    public enum SearchProviders { Default = 0, GlobalAddressList = 1, Directory = 2, ServerAddressBook = 4 }
    public enum SearchFields { DisplayName = 1 }
    public enum SearchOptions { Default = 0 }
    public enum CredentialRequestedType { Unknown, SignIn, LyncAutodiscover }
    public enum SourceNetworkType { Unknown, Self, SameEnterprise, FederatedPartner, PublicCloudPartner, OutsidePartner, ActiveDirectory }
    public enum ContactType { Unknown, Person, Group, Bot }
    public enum DefaultNoteType { None, Personal, OutOfOffice, Calendar }
    public enum ContactCapabilities { None = 0, InstantMessaging = 1 }
    public enum ContactCalendarState { Unknown, Free, Tentative, Busy, OutOfOffice }

    public class PresenceCapability { }
    public class ContactEndpoint { public string DisplayName { get; set; } public string Uri { get; set; } }

    public class LyncClientException : Exception { public LyncClientException() { } public LyncClientException(string m) : base(m) { } }
    public class ClientNotFoundException : LyncClientException { public ClientNotFoundException(string m) : base(m) { } }
    public class NotStartedByUserException : LyncClientException { }
    public class ItemNotFoundException : LyncClientException { }
    public class NotReadyException : LyncClientException { }
    public class ItemAlreadyExistException : LyncClientException { }
    public class SearchException : LyncClientException { }
    public class InvalidStateException : LyncClientException { }
    public class NotInitializedException : LyncClientException { }
    public class OperationException : LyncClientException { }
    public class MaxContentsExceededException : LyncClientException { }
    public class ContentTitleExistException : LyncClientException { }
    public class ContentTitleInvalidException : LyncClientException { }

    // A finished asynchronous call: every Begin... completes at once and calls its callback.
    internal sealed class Done : IAsyncResult
    {
        internal readonly object Result;
        private Done(object state, object result) { AsyncState = state; Result = result; }
        public object AsyncState { get; }
        public WaitHandle AsyncWaitHandle { get; } = new ManualResetEvent(true);
        public bool CompletedSynchronously => true;
        public bool IsCompleted => true;
        internal static IAsyncResult Call(AsyncCallback cb, object state, object result = null)
        {
            var ar = new Done(state, result);
            // The callback runs on the calling thread before the Begin method returns, unlike the
            // client, whose callbacks arrive later on another thread.
            cb?.Invoke(ar);
            return ar;
        }
    }

    public class ClientStateChangedEventArgs : EventArgs
    {
        internal ClientStateChangedEventArgs(ClientState o, ClientState n) { OldState = o; NewState = n; }
        public ClientState OldState { get; }
        public ClientState NewState { get; }
    }
    public class SignInDelayedEventArgs : EventArgs { }
    public class CredentialRequestedEventArgs : EventArgs
    {
        private readonly Client client;
        internal CredentialRequestedEventArgs(Client c) { client = c; }
        public CredentialRequestedType Type => CredentialRequestedType.SignIn;
        /// <summary>
        /// The password is ignored, and any submission completes a pending sign-in.
        /// </summary>
        public void Submit(string userName, string password, bool savePassword) => client.Submitted(userName, savePassword);
    }
    public class ContactInformationChangedEventArgs : EventArgs
    {
        internal ContactInformationChangedEventArgs(IEnumerable<ContactInformationType> t) { ChangedContactInformation = new List<ContactInformationType>(t); }
        public ICollection<ContactInformationType> ChangedContactInformation { get; }
    }

    public class SignInConfiguration { public bool IsPasswordSaved { get; internal set; } }

    public class Contact
    {
        private readonly Dictionary<ContactInformationType, object> info = new Dictionary<ContactInformationType, object>();
        internal Contact(string uri) { Uri = uri; info[ContactInformationType.Availability] = ContactAvailability.None; }
        public string Uri { get; }
        public object GetContactInformation(ContactInformationType t) => info.TryGetValue(t, out var v) ? v : null;
        public event EventHandler<ContactInformationChangedEventArgs> ContactInformationChanged;
        internal void Set(ContactInformationType t, object v)
        {
            info[t] = v;
            ContactInformationChanged?.Invoke(this, new ContactInformationChangedEventArgs(new[] { t }));
        }
    }

    public class Self
    {
        internal Self(string uri) { Contact = new Contact(uri); }
        public Contact Contact { get; }
        public IAsyncResult BeginPublishContactInformation(IDictionary<PublishableContactInformationType, object> values, AsyncCallback cb, object state)
        {
            foreach (var kv in values)
                if (kv.Key == PublishableContactInformationType.Availability) Contact.Set(ContactInformationType.Availability, kv.Value);
            return Done.Call(cb, state);
        }
        public void EndPublishContactInformation(IAsyncResult ar) { }
    }

    public class SearchResult { internal SearchResult(object r) { Result = r; } public object Result { get; } }
    public class SearchResults { public IList<SearchResult> AllResults { get; } = new List<SearchResult>(); }

    public class ContactManager
    {
        private readonly Dictionary<string, Contact> contacts = new Dictionary<string, Contact>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Both overloads give an empty result set, since the stub holds no contacts.
        /// </summary>
        public IAsyncResult BeginSearch(string searchKey, AsyncCallback cb, object state) => Done.Call(cb, state, new SearchResults());
        public IAsyncResult BeginSearch(string searchKey, SearchProviders providers, SearchFields fields, SearchOptions options, uint maxResults, AsyncCallback cb, object state)
            => Done.Call(cb, state, new SearchResults());
        public SearchResults EndSearch(IAsyncResult ar) => (SearchResults)((Done)ar).Result;
        public IAsyncResult BeginLookup(string lookupKey, AsyncCallback cb, object state) => Done.Call(cb, state, GetContactByUri(lookupKey));
        public object EndLookup(IAsyncResult ar) => ((Done)ar).Result;
        public Contact GetContactByUri(string uri)
        {
            // Any URI, even null or empty, gives a contact, created on first use and reused after,
            // with availability None.
            if (!contacts.TryGetValue(uri ?? "", out var c)) contacts[uri ?? ""] = c = new Contact(uri);
            return c;
        }
    }

    public class Client
    {
        private ClientState state = ClientState.Uninitialized;
        public ClientState State => state;
        public bool InSuppressedMode => true;
        public Self Self { get; private set; }
        public ContactManager ContactManager { get; } = new ContactManager();
        public ConversationManager ConversationManager { get; } = new ConversationManager();
        public SignInConfiguration SignInConfiguration { get; } = new SignInConfiguration();
        public event EventHandler<ClientStateChangedEventArgs> StateChanged;
        public event EventHandler<SignInDelayedEventArgs> SignInDelayed;
        public event EventHandler<CredentialRequestedEventArgs> CredentialRequested;

        private void Move(ClientState n)
        {
            var o = state;
            state = n;
            StateChanged?.Invoke(this, new ClientStateChangedEventArgs(o, n));
        }

        public IAsyncResult BeginInitialize(AsyncCallback cb, object state)
        {
            if (this.state != ClientState.Uninitialized) throw new InvalidStateException();
            Move(ClientState.SignedOut);
            return Done.Call(cb, state);
        }
        public void EndInitialize(IAsyncResult ar) { }

        // Sign-in asks for credentials; Submit on the event's arguments completes it.
        public IAsyncResult BeginSignIn(string userUri, string domainAndUser, string password, AsyncCallback cb, object state)
        {
            if (this.state != ClientState.SignedOut) throw new InvalidStateException();
            Self = new Self(userUri);
            Move(ClientState.SigningIn);
            // Any non-null password signs in at once without a check. With null, sign-in waits for
            // Submit on CredentialRequested and stays SigningIn if nobody handles the event.
            if (password != null) Submitted(userUri, false);
            else CredentialRequested?.Invoke(this, new CredentialRequestedEventArgs(this));
            return Done.Call(cb, state);
        }
        public void EndSignIn(IAsyncResult ar) { }

        internal void Submitted(string user, bool save)
        {
            SignInConfiguration.IsPasswordSaved = save;
            if (state == ClientState.SigningIn) Move(ClientState.SignedIn);
        }

        public IAsyncResult BeginSignOut(AsyncCallback cb, object state) { Move(ClientState.SignedOut); return Done.Call(cb, state); }
        public void EndSignOut(IAsyncResult ar) { }
        public IAsyncResult BeginShutdown(AsyncCallback cb, object state) { Move(ClientState.Uninitialized); return Done.Call(cb, state); }
        public void EndShutdown(IAsyncResult ar) { }
    }

    public class LyncClient : Client
    {
        private static LyncClient client;
        /// <summary>
        /// sideBySide is ignored and one shared instance is made on demand, while the real
        /// GetClient throws ClientNotFoundException when no client is running.
        /// </summary>
        public static LyncClient GetClient(bool sideBySide) => client ?? (client = new LyncClient());
        public static LyncClient GetClient() => GetClient(false);
        public static Extensibility.Automation GetAutomation() => new Extensibility.Automation();
    }
}

namespace Microsoft.Lync.Model.Extensibility
{
    public class Automation { }
    public class ConversationWindow { }
}
