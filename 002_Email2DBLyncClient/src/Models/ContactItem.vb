' Holds one contact's data as a flat, bindable row: a reference to the Lync Contact plus display,
' presence, calendar, note and capability values kept as plain fields. Every setter except Index
' stores its value and then calls OnPropertyChanged, which raises PropertyChanged with the given
' name and no check that the name is real. Nothing here reads from the Contact itself, so each
' field holds whatever a caller last copied in and stays unchanged until set again. Clone copies
' the item field by field.
Imports System.ComponentModel
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Windows.Controls
Imports Microsoft.Lync.Model
Namespace Models

Public Class ContactItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Private m_Index As Integer
    ''' <summary>
    ''' Reference to the Lync Contact; the other fields are separate copies, so they do not follow
    ''' later changes on this object unless a caller sets them again.
    ''' </summary>
    Private m_Contact As Microsoft.Lync.Model.Contact
    Private m_GridLines As DataGridGridLinesVisibility
    Private m_AppStatus As String
    Private m_ErrorMessage As String
    Private m_LastActivity As String
    Private m_LastActivityId As String


    Private m_DisplayName As String
    Private m_Photo As BitmapImage
    ''' <summary>
    ''' Held alongside m_Photo; setting either one leaves the other unchanged, so a caller who keeps
    ''' both in step must set both.
    ''' </summary>
    Private m_PhotoStream As Stream
    Private m_ContactType As ContactType
    Private m_Description As String
    Private m_FirstName As String
    Private m_LastName As String
    Private m_Activity As String
    Private m_ActivityId As String
    ''' <summary>
    ''' m_Availability and m_AvailabilityStr are stored independently; nothing here derives the
    ''' string from the enum value.
    ''' </summary>
    Private m_Availability As ContactAvailability
    Private m_AvailabilityStr As String
    Private m_PrimaryEmail As String
    Private m_LocationName As String
    Private m_TimeZone As String
    ''' <summary>
    ''' An Integer, so it reads 0 when unset, which cannot be told apart from a real zero bias.
    ''' </summary>
    Private m_TimeZoneBias As Integer
    Private m_MeetingSubject As String
    Private m_MeetingLocation As String
    ''' <summary>
    ''' Unset DateTime fields stay at DateTime.MinValue, so a reader cannot tell an unset time from
    ''' a real one without another check.
    ''' </summary>
    Private m_IdleStartTime As DateTime
    Private m_Title As String
    Private m_Company As String
    Private m_Department As String
    Private m_Office As String
    Private m_HomePageUrl As String
    Private m_DefaultNote As String
    ''' <summary>
    ''' Enum fields such as m_DefaultNoteType, m_ContactType and the calendar states start at their
    ''' zero value, not at a distinct unset marker.
    ''' </summary>
    Private m_DefaultNoteType As DefaultNoteType
    Private m_DefaultNotePublishedTime As DateTime
    Private m_PersonalNote As String
    Private m_OutOfOfficeNote As String
    ''' <summary>
    ''' Kept apart from m_OutOfOfficeNote; a non-empty note does not set this flag and clearing the
    ''' flag does not clear the note.
    ''' </summary>
    Private m_IsOutOfOffice As Boolean
    Private m_SourceNetwork As SourceNetworkType
    Private m_IconUrl As String
    Private m_IconStream As Stream
    Private m_CapabilityString As String
    Private m_Capabilities As ContactCapabilities
    Private m_AttributionString As String
    Private m_NextCalendarStateStartTime As DateTime
    Private m_NextCalendarState As ContactCalendarState
    Private m_CurrentCalendarState As ContactCalendarState

    ''' <summary>
    ''' The list fields start as Nothing and are only replaced whole by their setters, so readers
    ''' must check for Nothing before iterating.
    ''' </summary>
    Private m_InstantMessageAddresses As List(Of String)
    Private m_CapabilityDetails As List(Of PresenceCapability)
    Private m_ContactEndpoints As List(Of ContactEndpoint)
    Private m_EmailAddresses As List(Of String)
    Private m_CustomActivity As List(Of String)

    Private m_Invalid As Object


    ''' <summary>
    ''' Fifteen spare Object slots, each exposed by a matching ReservedN property that notifies on
    ''' set like the named ones.
    ''' </summary>
    Private m_Reserved1 As Object
    Private m_Reserved2 As Object
    Private m_Reserved3 As Object
    Private m_Reserved4 As Object
    Private m_Reserved5 As Object
    Private m_Reserved6 As Object
    Private m_Reserved7 As Object
    Private m_Reserved8 As Object
    Private m_Reserved9 As Object
    Private m_Reserved10 As Object
    Private m_Reserved11 As Object
    Private m_Reserved12 As Object
    Private m_Reserved13 As Object
    Private m_Reserved14 As Object
    Private m_Reserved15 As Object

    ''' <summary>
    ''' Per-item grid-line setting, so a row template can bind its own value; it stays at the enum's
    ''' default until set.
    ''' </summary>
    Property GridLines() As DataGridGridLinesVisibility
        Get
            Return m_GridLines
        End Get
        Set(value As DataGridGridLinesVisibility)
            m_GridLines = value
            OnPropertyChanged("GridLines")
        End Set
    End Property


    ''' <summary>
    ''' Index is the only property whose setter raises no PropertyChanged, so a binding to it does
    ''' not refresh when it changes after the binding has read it.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal value As Integer)
            m_Index = value
        End Set
    End Property


    ''' <summary>
    ''' LastActivity and LastActivityId are stored apart from Activity and ActivityId; no code here
    ''' copies one pair into the other, so any link between the two pairs is up to callers.
    ''' </summary>
    Property LastActivity() As String
        Get
            Return m_LastActivity
        End Get
        Set(ByVal value As String)
            m_LastActivity = value
            OnPropertyChanged("LastActivity")
        End Set
    End Property

    Property LastActivityId() As String
        Get
            Return m_LastActivityId
        End Get
        Set(ByVal value As String)
            m_LastActivityId = value
            OnPropertyChanged("LastActivityId")
        End Set
    End Property

    Property AppStatus() As String
        Get
            Return m_AppStatus
        End Get
        Set(ByVal value As String)
            m_AppStatus = value
            OnPropertyChanged("AppStatus")
        End Set
    End Property

    ''' <summary>
    ''' Plain text with notification, like AppStatus; setting it does not alter any other field.
    ''' </summary>
    Property ErrorMessage() As String
        Get
            Return m_ErrorMessage
        End Get
        Set(ByVal value As String)
            m_ErrorMessage = value
            OnPropertyChanged("ErrorMessage")
        End Set
    End Property

    'import the lync supported properties here

    Property Contact As Microsoft.Lync.Model.Contact
        Get
            ' Returns the stored reference as given, Nothing until a caller sets it.
            Return Me.m_Contact
        End Get
        Set(ByVal value As Microsoft.Lync.Model.Contact)
            Me.m_Contact = value
            ' Notifies as "Contact" only; bindings on DisplayName and the other copied fields are
            ' not refreshed by replacing the Contact.
            OnPropertyChanged("Contact")
        End Set
    End Property

    ''' <summary>
    ''' Like the other copied strings it starts as Nothing, not an empty string, so callers
    ''' comparing it or calling methods on it must check for Nothing first.
    ''' </summary>
    Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal value As String)
            m_DisplayName = value
            OnPropertyChanged("DisplayName")
        End Set
    End Property

    ''' <summary>
    ''' Held apart from EmailAddresses; setting the list does not fill this field, nor the reverse.
    ''' </summary>
    Property PrimaryEmail() As String
        Get
            Return m_PrimaryEmail
        End Get
        Set(ByVal value As String)
            m_PrimaryEmail = value
            OnPropertyChanged("PrimaryEmail")
        End Set
    End Property

    Property FirstName() As String
        Get
            Return m_FirstName
        End Get
        Set(ByVal value As String)
            m_FirstName = value
            OnPropertyChanged("FirstName")
        End Set
    End Property
    Property LastName() As String
        Get
            Return m_LastName
        End Get
        Set(ByVal value As String)
            m_LastName = value
            OnPropertyChanged("LastName")
        End Set
    End Property
    Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal value As String)
            m_Title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    Property LocationName() As String
        Get
            Return m_LocationName
        End Get
        Set(ByVal value As String)
            m_LocationName = value
            OnPropertyChanged("LocationName")
        End Set
    End Property
    Property Company() As String
        Get
            Return m_Company
        End Get
        Set(ByVal value As String)
            m_Company = value
            OnPropertyChanged("Company")
        End Set
    End Property
    Property Department() As String
        Get
            Return m_Department
        End Get
        Set(ByVal value As String)
            m_Department = value
            OnPropertyChanged("Department")
        End Set
    End Property
    Property Office() As String
        Get
            Return m_Office
        End Get
        Set(ByVal value As String)
            m_Office = value
            OnPropertyChanged("Office")
        End Set
    End Property
    Property HomePageUrl() As String
        Get
            Return m_HomePageUrl
        End Get
        Set(ByVal value As String)
            m_HomePageUrl = value
            OnPropertyChanged("HomePageUrl")
        End Set
    End Property
    Property Photo() As BitmapImage
        Get
            Return m_Photo
        End Get
        Set(ByVal value As BitmapImage)
            m_Photo = value
            OnPropertyChanged("Photo")
        End Set
    End Property

    'phtoto stream
    Property PhotoStream() As Stream
        Get
            Return m_PhotoStream
        End Get
        Set(ByVal value As Stream)
            m_PhotoStream = value
            OnPropertyChanged("PhotoStream")
        End Set
    End Property
    Property ContactType() As ContactType
        Get
            Return m_ContactType
        End Get
        Set(ByVal value As ContactType)
            m_ContactType = value
            OnPropertyChanged("ContactType")
        End Set
    End Property
    Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
            OnPropertyChanged("Description")
        End Set
    End Property


    ''' <summary>
    ''' Activity and ActivityId are independent strings; changing one raises a notification only for
    ''' its own name.
    ''' </summary>
    Property Activity() As String
        Get
            Return m_Activity
        End Get
        Set(ByVal value As String)
            m_Activity = value
            OnPropertyChanged("Activity")
        End Set
    End Property

    Property ActivityId() As String
        Get
            Return m_ActivityId
        End Get
        Set(ByVal value As String)
            m_ActivityId = value
            OnPropertyChanged("ActivityId")
        End Set
    End Property

    ''' <summary>
    ''' A trigger or converter bound to this enum does not see AvailabilityStr change, since each
    ''' notifies under its own name.
    ''' </summary>
    Property Availability() As ContactAvailability
        Get
            Return m_Availability
        End Get
        Set(ByVal value As ContactAvailability)
            m_Availability = value
            OnPropertyChanged("Availability")
        End Set
    End Property

    Property AvailabilityStr() As String
        Get
            Return m_AvailabilityStr
        End Get
        Set(ByVal value As String)
            m_AvailabilityStr = value
            OnPropertyChanged("AvailabilityStr")
        End Set
    End Property

    ''' <summary>
    ''' DefaultNote, DefaultNoteType and DefaultNotePublishedTime are three separate settings;
    ''' readers see whichever value was last set for each, whether or not the others were updated
    ''' with it.
    ''' </summary>
    Property DefaultNote() As String
        Get
            Return m_DefaultNote
        End Get
        Set(ByVal value As String)
            m_DefaultNote = value
            OnPropertyChanged("DefaultNote")
        End Set
    End Property

    Property DefaultNoteType() As DefaultNoteType
        Get
            Return m_DefaultNoteType
        End Get
        Set(ByVal value As DefaultNoteType)
            m_DefaultNoteType = value
            OnPropertyChanged("DefaultNoteType")
        End Set
    End Property

    ''' <summary>
    ''' PersonalNote, OutOfOfficeNote and DefaultNote are each stored separately; nothing here
    ''' chooses which one to show.
    ''' </summary>
    Property PersonalNote() As String
        Get
            Return m_PersonalNote
        End Get
        Set(ByVal value As String)
            m_PersonalNote = value
            OnPropertyChanged("PersonalNote")
        End Set
    End Property

    Property OutOfOfficeNote() As String
        Get
            Return m_OutOfOfficeNote
        End Get
        Set(ByVal value As String)
            m_OutOfOfficeNote = value
            OnPropertyChanged("OutOfOfficeNote")
        End Set
    End Property

    ''' <summary>
    ''' MeetingSubject and MeetingLocation are stored apart from the calendar state fields; setting
    ''' a calendar state does not clear them.
    ''' </summary>
    Property MeetingSubject() As String
        Get
            Return m_MeetingSubject
        End Get
        Set(ByVal value As String)
            m_MeetingSubject = value
            OnPropertyChanged("MeetingSubject")
        End Set
    End Property

    Property MeetingLocation() As String
        Get
            Return m_MeetingLocation
        End Get
        Set(ByVal value As String)
            m_MeetingLocation = value
            OnPropertyChanged("MeetingLocation")
        End Set
    End Property
    Property IconUrl() As String
        Get
            Return m_IconUrl
        End Get
        Set(ByVal value As String)
            m_IconUrl = value
            OnPropertyChanged("IconUrl")
        End Set
    End Property

    Property IconStream() As Stream
        Get
            Return m_IconStream
        End Get
        Set(ByVal value As Stream)
            ' Same ownership as PhotoStream: the stream reference is kept as given and is neither
            ' rewound nor closed by this class.
            m_IconStream = value
            OnPropertyChanged("IconStream")
        End Set
    End Property
    ''' <summary>
    ''' A free-form string stored apart from TimeZoneBias; nothing keeps the two consistent.
    ''' </summary>
    Property TimeZone() As String
        Get
            Return m_TimeZone
        End Get
        Set(ByVal value As String)
            m_TimeZone = value
            OnPropertyChanged("TimeZone")
        End Set
    End Property
    ''' <summary>
    ''' Stored as given, with no unit conversion or range check applied here.
    ''' </summary>
    Property TimeZoneBias() As Integer
        Get
            Return m_TimeZoneBias
        End Get
        Set(ByVal value As Integer)
            m_TimeZoneBias = value
            OnPropertyChanged("TimeZoneBias")
        End Set
    End Property

    'contact  property
    Property DefaultNotePublishedTime() As DateTime
        Get
            Return m_DefaultNotePublishedTime
        End Get
        Set(ByVal value As DateTime)
            m_DefaultNotePublishedTime = value
            OnPropertyChanged("DefaultNotePublishedTime")
        End Set
    End Property

    ''' <summary>
    ''' Set on its own; assigning NextCalendarState does not update this time, nor the reverse.
    ''' </summary>
    Property NextCalendarStateStartTime() As DateTime
        Get
            Return m_NextCalendarStateStartTime
        End Get
        Set(ByVal value As DateTime)
            m_NextCalendarStateStartTime = value
            OnPropertyChanged("NextCalendarStateStartTime")
        End Set
    End Property

    Property NextCalendarState() As ContactCalendarState
        Get
            Return m_NextCalendarState
        End Get
        Set(ByVal value As ContactCalendarState)
            m_NextCalendarState = value
            OnPropertyChanged("NextCalendarState")
        End Set
    End Property

    Property CurrentCalendarState() As ContactCalendarState
        Get
            Return m_CurrentCalendarState
        End Get
        Set(ByVal value As ContactCalendarState)
            m_CurrentCalendarState = value
            OnPropertyChanged("CurrentCalendarState")
        End Set
    End Property

    Property SourceNetwork() As SourceNetworkType
        Get
            Return m_SourceNetwork
        End Get
        Set(ByVal value As SourceNetworkType)
            m_SourceNetwork = value
            OnPropertyChanged("SourceNetwork")
        End Set
    End Property

    Property AttributionString() As String
        Get
            Return m_AttributionString
        End Get
        Set(ByVal value As String)
            m_AttributionString = value
            OnPropertyChanged("AttributionString")
        End Set
    End Property

    Property IdleStartTime() As DateTime
        Get
            Return m_IdleStartTime
        End Get
        Set(ByVal value As DateTime)
            m_IdleStartTime = value
            OnPropertyChanged("IdleStartTime")
        End Set
    End Property

    Property IsOutOfOffice() As Boolean
        Get
            Return m_IsOutOfOffice
        End Get
        Set(ByVal value As Boolean)
            m_IsOutOfOffice = value
            OnPropertyChanged("IsOutOfOffice")
        End Set
    End Property

    ''' <summary>
    ''' Object-typed, so any value, including Nothing or a boxed value type, can be stored, and
    ''' bindings read it as given.
    ''' </summary>
    Property Invalid() As Object
        Get
            Return m_Invalid
        End Get
        Set(ByVal value As Object)
            m_Invalid = value
            OnPropertyChanged("Invalid")
        End Set
    End Property

    Property CapabilityString() As String
        Get
            Return m_CapabilityString
        End Get
        Set(ByVal value As String)
            m_CapabilityString = value
            OnPropertyChanged("CapabilityString")
        End Set
    End Property


    ''' <summary>
    ''' Capabilities holds the enum value while CapabilityString and CapabilityDetails are separate
    ''' fields; setting one notifies only its own name.
    ''' </summary>
    Property Capabilities() As ContactCapabilities
        Get
            Return m_Capabilities
        End Get
        Set(ByVal value As ContactCapabilities)
            m_Capabilities = value
            OnPropertyChanged("Capabilities")
        End Set
    End Property


    ''' <summary>
    ''' Assigning a new list notifies; adding to or removing from the current list does not, because
    ''' List(Of T) raises no change events, so a bound view only refreshes when a whole new list is
    ''' set.
    ''' </summary>
    Property CapabilityDetails() As List(Of PresenceCapability)
        Get
            Return m_CapabilityDetails
        End Get
        Set(ByVal value As List(Of PresenceCapability))
            m_CapabilityDetails = value
            OnPropertyChanged("CapabilityDetails")
        End Set
    End Property

    Property CustomActivity() As List(Of String)
        Get
            Return m_CustomActivity
        End Get
        Set(ByVal value As List(Of String))
            m_CustomActivity = value
            OnPropertyChanged("CustomActivity")
        End Set
    End Property


    ''' <summary>
    ''' The setter keeps the caller's list instance, so later changes the caller makes to that list
    ''' show up here too, without a notification.
    ''' </summary>
    Property InstantMessageAddresses() As List(Of String)
        Get
            Return m_InstantMessageAddresses
        End Get
        Set(ByVal value As List(Of String))
            m_InstantMessageAddresses = value
            OnPropertyChanged("InstantMessageAddresses")
        End Set
    End Property

    Property EmailAddresses() As List(Of String)
        Get
            Return m_EmailAddresses
        End Get
        Set(ByVal value As List(Of String))
            m_EmailAddresses = value
            OnPropertyChanged("EmailAddresses")
        End Set
    End Property

    ''' <summary>
    ''' Holds the Lync endpoint objects by reference, exactly as supplied.
    ''' </summary>
    Property ContactEndpoints() As List(Of ContactEndpoint)
        Get
            Return m_ContactEndpoints
        End Get
        Set(ByVal value As List(Of ContactEndpoint))
            m_ContactEndpoints = value
            OnPropertyChanged("ContactEndpoints")
        End Set
    End Property



    ''' <summary>
    ''' The ReservedN properties are Public and notify under their own names, so a binding path such
    ''' as Reserved3 refreshes on set; they are declared from 15 down to 1.
    ''' </summary>
    Public Property Reserved15() As Object
        Get
            Return m_Reserved15
        End Get
        Set(ByVal value As Object)
            m_Reserved15 = value
            OnPropertyChanged("Reserved15")
        End Set
    End Property

    Public Property Reserved14() As Object
        Get
            Return m_Reserved14
        End Get
        Set(ByVal value As Object)
            m_Reserved14 = value
            OnPropertyChanged("Reserved14")
        End Set
    End Property

    Public Property Reserved13() As Object
        Get
            Return m_Reserved13
        End Get
        Set(ByVal value As Object)
            m_Reserved13 = value
            OnPropertyChanged("Reserved13")
        End Set
    End Property

    Public Property Reserved12() As Object
        Get
            Return m_Reserved12
        End Get
        Set(ByVal value As Object)
            m_Reserved12 = value
            OnPropertyChanged("Reserved12")
        End Set
    End Property

    Public Property Reserved11() As Object
        Get
            Return m_Reserved11
        End Get
        Set(ByVal value As Object)
            m_Reserved11 = value
            OnPropertyChanged("Reserved11")
        End Set
    End Property

    Public Property Reserved10() As Object
        Get
            Return m_Reserved10
        End Get
        Set(ByVal value As Object)
            m_Reserved10 = value
            OnPropertyChanged("Reserved10")
        End Set
    End Property

    Public Property Reserved9() As Object
        Get
            Return m_Reserved9
        End Get
        Set(ByVal value As Object)
            m_Reserved9 = value
            OnPropertyChanged("Reserved9")
        End Set
    End Property

    Public Property Reserved8() As Object
        Get
            Return m_Reserved8
        End Get
        Set(ByVal value As Object)
            m_Reserved8 = value
            OnPropertyChanged("Reserved8")
        End Set
    End Property

    Public Property Reserved7() As Object
        Get
            Return m_Reserved7
        End Get
        Set(ByVal value As Object)
            m_Reserved7 = value
            OnPropertyChanged("Reserved7")
        End Set
    End Property

    Public Property Reserved6() As Object
        Get
            Return m_Reserved6
        End Get
        Set(ByVal value As Object)
            m_Reserved6 = value
            OnPropertyChanged("Reserved6")
        End Set
    End Property

    Public Property Reserved5() As Object
        Get
            Return m_Reserved5
        End Get
        Set(ByVal value As Object)
            m_Reserved5 = value
            OnPropertyChanged("Reserved5")
        End Set
    End Property

    Public Property Reserved4() As Object
        Get
            Return m_Reserved4
        End Get
        Set(ByVal value As Object)
            m_Reserved4 = value
            OnPropertyChanged("Reserved4")
        End Set
    End Property

    Public Property Reserved3() As Object
        Get
            Return m_Reserved3
        End Get
        Set(ByVal value As Object)
            m_Reserved3 = value
            OnPropertyChanged("Reserved3")
        End Set
    End Property

    Public Property Reserved2() As Object
        Get
            Return m_Reserved2
        End Get
        Set(ByVal value As Object)
            m_Reserved2 = value
            OnPropertyChanged("Reserved2")
        End Set
    End Property

    Public Property Reserved1() As Object
        Get
            Return m_Reserved1
        End Get
        Set(ByVal value As Object)
            m_Reserved1 = value
            OnPropertyChanged("Reserved1")
        End Set
    End Property


    ''' <summary>
    ''' Declared with an explicit delegate signature; Visual Basic backs it with the hidden
    ''' PropertyChangedEvent field that Clone clears.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Unlike Account and CmdLine, no VerifyPropertyName check runs here, so a misspelt name is
    ''' raised as given and a listener matching by name ignores it. The event fires on whatever
    ''' thread called the setter.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' This is a shallow copy. Contact, Photo, both streams and every list are shared with the
    ''' original. The clone starts with no PropertyChanged listeners of its own.
    ''' </summary>
    Public Function Clone() As ContactItem
        ' MemberwiseClone copies every field, including the hidden event backing field, so without
        ' the next line the copy would point at the same handler list.
        Dim c As ContactItem = DirectCast(Me.MemberwiseClone, ContactItem)
        ' Clearing the field stops setters on the clone from raising events to handlers attached
        ' to the original, which would otherwise receive the clone as sender.
        c.PropertyChangedEvent = Nothing
        Return c
    End Function

End Class
End Namespace
