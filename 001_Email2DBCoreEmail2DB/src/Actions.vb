''' <summary>
''' Holds the settings of several mail-processing actions as public fields, one class per action: a
''' DNS lookup, a Dropbox download, a Dropbox upload, adding a message to Exchange and creating an
''' Exchange appointment. Each class builds a marked-up one-line summary in ActionDescription from
''' Core.markupClassDesc and Core.MarkUp pieces and ends it with a closing TextBlock tag. Each class
''' round-trips its fields through clsXML in its XML property: the getter appends every field under
''' a tag name and the setter extracts the same tags back. Condition and any nested Dropbox settings
''' are stored as embedded XML. Failures in either direction are logged through Core.SystemError
''' instead of being thrown.
''' </summary>
Public Class clsActionDNS
    Public ID As String = Core.UniqueKey()
    ''' <summary>
    ''' ClassName is written as the "Class" tag and prefixes the location passed to
    ''' Core.SystemError; none of the setters read it back.
    ''' </summary>
    Public ClassName As String = "DNS"
    Public ClassDesc As String = "DNS Lookup"
    Public Enabled As Boolean = True
    Public Condition As String
    Public Address As String
    Public DNSServer As String
    ''' <summary>
    ''' RecordType is 1-based: a value of n selects the n-th entry of strRecTypes, so 0 has no name
    ''' of its own.
    ''' </summary>
    Public RecordType As Int16
    Public AssignTo As String
    Public JustFirst As Boolean ' only worry about the first record that comes back
    ''' <summary>
    ''' Comma-separated display names, 24 in all, in the order RecordType numbers them from 1. No
    ''' name may contain a comma, because the list is split on commas.
    ''' </summary>
    Private strRecTypes As String _
            = "Address (A)" _
            & ",Name Server (NS)" _
            & ",Mail Destination (MD)" _
            & ",Mail Forwarder (MF)" _
            & ",Canonical Name (CName)" _
            & ",Start Of Authority (SOA)" _
            & ",Mailbox (MB)" _
            & ",Mail Group(MG)" _
            & ",Mailbox Rename (MR)" _
            & ",NULL (NULL)" _
            & ",Well Known Service (WKS)" _
            & ",Pointer (PTR)" _
            & ",Host Information (HINFO)" _
            & ",Mail Information (MINFO)" _
            & ",Mail Exchange (MX)" _
            & ",Text (TXT)" _
            & ",Responsible Person (RP)" _
            & ",Service (AFSDB)" _
            & ",X25 (X25)" _
            & ",ISDN (ISDN)" _
            & ",Route Through (RT)" _
            & ",AAAA (AAAA)" _
            & ",Naming Authority (NAPTR)" _
            & ",Reverse DNS"
    ''' <summary>
    ''' Cache of the split name list, filled on the first read of RecordTypeName and reused after
    ''' that.
    ''' </summary>
    Private strTypes() As String
    ''' <summary>
    ''' Returns the name for TypeNumber when it is above 0, otherwise for this instance's
    ''' RecordType. For example, RecordType 15 gives index 14, "Mail Exchange (MX)", and 24 gives
    ''' "Reverse DNS".
    ''' </summary>
    Public ReadOnly Property RecordTypeName(Optional ByVal TypeNumber As Int16 = 0) As String
        Get
            ' resolve record type name from record type
            On Error Resume Next
            ' While strTypes is still unset, UBound raises an error, and On Error Resume Next
            ' continues with the Split line inside the If, so the list is filled either way.
            If UBound(strTypes) = -1 Then
                strTypes = Split(strRecTypes, ",")
            End If
            ' Both IIf branches are evaluated, but both are plain arithmetic. An index outside 0
            ' to 23 raises an error that On Error Resume Next swallows, so no name is assigned.
            RecordTypeName = strTypes(IIf(TypeNumber > 0, TypeNumber - 1, RecordType - 1))
            Exit Property
        End Get
    End Property
    Public ReadOnly Property ActionDescription As String
        Get
            ' Errors in any step are skipped, so a summary is still returned even if one piece
            ' fails.
            On Error Resume Next
            Dim x As String
            x = Core.markupClassDesc(ClassDesc, Condition)
                ' The pieces follow a fixed order: the header from markupClassDesc, then the
                ' address, the record type name, and then the optional server and assignment
                ' target. For Address "example.com" with RecordType 15 and no server, the visible
                ' text ends "example.com Type Mail Exchange (MX)".
                x &= Core.MarkUp(Address, Core.syntaxColor.Param1)
                x &= " Type " & Core.MarkUp(Me.RecordTypeName(), Core.syntaxColor.Param2)
            ' Len of an unset String is 0, so the server and AssignTo parts are left out when
            ' those fields were never filled.
            If Len(DNSServer) > 0 Then
                x &= " Use Server " & Core.MarkUp(DNSServer, Core.syntaxColor.Param2)
            End If
            If Len(AssignTo) > 0 Then
                x &= Core.MarkUp(" (Assign To " & AssignTo & ")", Core.syntaxColor.AssignToColor)
            End If
            x &= "</TextBlock>"
            ActionDescription = x
        End Get
    End Property
    ''' <summary>
    ''' Writes the fields in a fixed tag order. Condition goes through AppendXML, matching the
    ''' setter, which reads it back with the embedded-XML flag.
    ''' </summary>
    Public Property XML As String
        Get
            Try
                Dim x As New clsXML
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(Address, "Address")
                x.Append(RecordType, "RecordType")
                x.Append(DNSServer, "DNSServer")
                x.Append(JustFirst, "JustFirst")
                x.Append(AssignTo, "AssignTo")
                x.AppendXML(Condition, "Condition")
                XML = x.getXML
                Exit Property
            Catch
                ' On failure the error is logged and an empty string is returned, so a caller
                ' receiving "" is looking at a failed serialisation, not an empty action.
                Core.SystemError(ClassName & ".getXML", "")
                XML = ""
                Exit Property
            End Try
        End Get
        Set(value As String)
            Try
                Dim x As New clsXML
                x.XML = value

                ' Fields are read back by tag name. The Class tag written by the getter is not
                ' read here, because the class is already fixed by the time this setter runs.
                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(Address, "Address")
                x.Extract(RecordType, "RecordType")
                x.Extract(DNSServer, "DNSServer")
                x.Extract(JustFirst, "JustFirst")
                x.Extract(AssignTo, "AssignTo")
                ' The third argument True pairs with AppendXML in the getter, so the condition's
                ' own markup is read back as a block.
                x.Extract(Condition, "Condition", True)

                Exit Property
            Catch
                ' A failure partway through leaves any fields extracted before the error already
                ' changed.
                Core.SystemError(ClassName & ".setXML", "")
                Exit Property
            End Try
        End Set
    End Property
End Class
''' <summary>
''' Settings for fetching GetFromFile from the account held in Dropbox and saving it to SaveToFile.
''' </summary>
Public Class clsActionDropboxGet
    Public ID As String = Core.UniqueKey()
    Public ClassName As String = "DropboxDownload"
    Public ClassDesc As String = "Download From Dropbox"
    Public Enabled As Boolean = True
    ''' <summary>
    ''' HasError and LastError are not written by the XML property, so they do not survive a save
    ''' and load.
    ''' </summary>
    Public HasError As Boolean
    Public LastError As String
    Public Condition As String
    Public Dropbox As New clsDropbox
    Public SaveToFile As String
    Public AssignTo As String
    ''' <summary>
    ''' Cache starts as True for a new instance; loading replaces it with the stored value.
    ''' </summary>
    Public Cache As Boolean = True
    Public GetFromFile As String

    Public ReadOnly Property ActionDescription As String
        Get
            Dim x As String
            ' IIf evaluates both arguments, so MarkUp is called for the assignment part even when
            ' AssignTo is empty, and that result is then discarded.
            x = Core.markupClassDesc(ClassDesc, Condition) _
                & Core.MarkUp(GetFromFile, Core.syntaxColor.Param1) _
                & " From " _
                & Core.MarkUp(Dropbox.AccountName, Core.syntaxColor.Param2) _
                & " To " _
                & Core.MarkUp(SaveToFile, Core.syntaxColor.Param2) _
                & IIf(Len(AssignTo) > 0, Core.MarkUp(" (Assign To " & AssignTo & ")", Core.syntaxColor.AssignToColor), "")
            x &= "</TextBlock>"
            ActionDescription = x
        End Get
    End Property
    Public Property XML As String
        Get
            Dim x As clsXML
            Dim y As String
            Try
                x = New clsXML
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(SaveToFile, "SaveToFile")
                x.Append(Cache, "Cache")
                x.Append(GetFromFile, "GetFromFile")
                x.Append(AssignTo, "AssignTo")
                x.AppendXML(Condition, "Condition")
                ' The account settings are serialised by clsDropbox itself and nested whole under
                ' the Dropbox tag.
                y = Dropbox.XML
                x.AppendXML(y, "Dropbox")
                XML = x.getXML
                Exit Property
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                XML = ""
                Exit Property
            End Try
        End Get
        Set(value As String)
            Try
                Dim x As clsXML
                Dim y As String
                x = New clsXML
                y = ""
                x.XML = value
                ' ExtractUntil is set to the nested element's tag while the action's own fields
                ' are read. It is cleared before the Dropbox element itself is extracted, and that
                ' order has to be kept.
                x.ExtractUntil = "Dropbox"
                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(SaveToFile, "SaveToFile")
                x.Extract(Cache, "Cache")
                x.Extract(GetFromFile, "GetFromFile")
                x.Extract(AssignTo, "AssignTo")
                x.Extract(Condition, "Condition", True)
                x.ExtractUntil = ""
                x.Extract(y, "Dropbox", True)
                ' The account object is only reloaded when a non-empty Dropbox element was found;
                ' otherwise it keeps the state it was constructed with.
                If y.Length > 0 Then Dropbox.XML = y

                Exit Property
            Catch
                ' The setter logs under the same "getXML" location as the getter, so a log entry
                ' alone does not tell the two apart.
                Core.SystemError(ClassName & ".getXML", "")
                Exit Property
            End Try
        End Set
    End Property
End Class
''' <summary>
''' Settings for uploading the file named by FileName to FolderPath on the account held in Dropbox.
''' </summary>
Public Class clsActionDropboxUp
    Public ID As String = Core.UniqueKey()
    Public ClassName As String = "DropboxUpload"
    Public ClassDesc As String = "Upload To Dropbox"
    Public Enabled As Boolean = True
    Public HasError As Boolean
    Public LastError As String
    Public Condition As String
    Public Dropbox As New clsDropbox
    Public Mask As String
    ''' <summary>
    ''' Mask, MaxFileSize, IncludeInline, RenameTo and Overwrite are saved and loaded but do not
    ''' appear in ActionDescription.
    ''' </summary>
    Public MaxFileSize As Integer
    Public IncludeInline As Boolean
    Public FileName As String
    Public RenameTo As String
    Public FieldAssignTo As String
    Public FolderPath As String
    Public Overwrite As Boolean

    Public ReadOnly Property ActionDescription As String
        Get
            Dim x As String
            ' The summary shows the file, the account name and the folder path, then the
            ' assignment target only when FieldAssignTo is non-empty.
            x = Core.markupClassDesc(ClassDesc, Condition) _
                & Core.MarkUp(FileName, Core.syntaxColor.Param1) _
                & " To " _
                & Core.MarkUp(Dropbox.AccountName, Core.syntaxColor.Param2) _
                & " " _
                & Core.MarkUp(FolderPath, Core.syntaxColor.Param2) _
                & IIf(Len(FieldAssignTo) > 0, Core.MarkUp(" (Assign To " & FieldAssignTo & ")", Core.syntaxColor.AssignToColor), "")
            x &= "</TextBlock>"
            ActionDescription = x
        End Get
    End Property
    Public Property XML As String
        Get
            Dim x As clsXML
            Dim y As String
            Try
                x = New clsXML
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(Mask, "Mask")
                x.Append(MaxFileSize, "MaxFileSize")
                x.Append(FileName, "FileName")
                x.Append(RenameTo, "RenameTo")
                x.Append(FieldAssignTo, "FieldAssignTo")
                x.Append(IncludeInline, "IncludeInline")
                x.Append(FolderPath, "FolderPath")
                x.Append(Overwrite, "Overwrite")
                x.AppendXML(Condition, "Condition")
                y = Dropbox.XML
                ' As in the download action, the nested account XML is appended last, after
                ' Condition.
                x.AppendXML(y, "Dropbox")
                XML = x.getXML
                Exit Property
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                XML = ""
                Exit Property
            End Try
        End Get
        Set(value As String)
            Try
                Dim x As clsXML
                Dim y As String
                x = New clsXML
                y = ""
                x.XML = value
                ' The action's own fields are read while ExtractUntil names the nested Dropbox
                ' element, and it is cleared before that element is read.
                x.ExtractUntil = "Dropbox"
                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(Mask, "Mask")
                x.Extract(MaxFileSize, "MaxFileSize")
                x.Extract(FileName, "FileName")
                x.Extract(RenameTo, "RenameTo")
                x.Extract(FieldAssignTo, "FieldAssignTo")
                x.Extract(IncludeInline, "IncludeInline")
                x.Extract(FolderPath, "FolderPath")
                x.Extract(Overwrite, "Overwrite")
                x.Extract(Condition, "Condition", True)

                x.ExtractUntil = ""
                x.Extract(y, "Dropbox", True)
                ' An empty or missing Dropbox element leaves the account object unchanged.
                If y.Length > 0 Then Dropbox.XML = y

                Exit Property
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                Exit Property
            End Try
        End Set
    End Property
End Class

''' <summary>
''' Settings for adding a message to an Exchange folder reached through EWSUrl with the stored
''' credentials.
''' </summary>
Public Class clsActionExAdd
    Public ID As String = Core.UniqueKey()
    Public ClassName As String = "ExchangeAdd"
    Public ClassDesc As String = "Add Message To Exchange"
    Public Enabled As Boolean = True
    Public Condition As String
    Public EWSUrl As String
    Public EWSUsername As String
    ''' <summary>
    ''' The password is written with AppendPassword and read with the fourth Extract argument set to
    ''' True, a separate path from every other field.
    ''' </summary>
    Public EWSPassword As String
    Public FolderID As String
    Public FolderName As String
    Public ToAddress As String
    ''' <summary>
    ''' MarkAsRead is an Int16, not a Boolean, and is saved as that number.
    ''' </summary>
    Public MarkAsRead As Int16
    Public AssignIDTo As String

    Public ReadOnly Property ActionDescription As String
        Get
            Dim x As String
            ' Only FolderName appears in the summary; FolderID is saved and loaded but not shown.
            x = Core.markupClassDesc(ClassDesc, Condition) _
                & Core.MarkUp(EWSUrl, Core.syntaxColor.Param1) _
                & Core.MarkUp(" Folder " & FolderName, Core.syntaxColor.Param2) _
                & IIf(Len(AssignIDTo) > 0, Core.MarkUp(" (Assign Message ID To " & AssignIDTo & ")", Core.syntaxColor.AssignToColor), "")
            x &= "</TextBlock>"
            ActionDescription = x
        End Get
    End Property
    Public Property XML As String
        Get
            Try
                Dim x As New clsXML
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(EWSUrl, "EWSUrl")
                x.Append(EWSUsername, "EWSUsername")
                x.AppendPassword(EWSPassword, "EWSPassword")
                x.Append(FolderID, "FolderID")
                x.Append(FolderName, "FolderName")
                x.Append(ToAddress, "ToAddress")
                x.Append(MarkAsRead, "MarkAsRead")
                x.Append(AssignIDTo, "AssignIDTo")
                x.AppendXML(Condition, "Condition")
                XML = x.getXML
                Exit Property
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                XML = ""
                Exit Property
            End Try
        End Get
        Set(value As String)
            Try
                Dim x As New clsXML
                x.XML = value

                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(EWSUrl, "EWSUrl")
                x.Extract(EWSUsername, "EWSUsername")
                ' The fourth argument True reads the password through the path that matches
                ' AppendPassword in the getter.
                x.Extract(EWSPassword, "EWSPassword", False, True)
                x.Extract(FolderID, "FolderID")
                x.Extract(FolderName, "FolderName")
                x.Extract(ToAddress, "ToAddress")
                x.Extract(MarkAsRead, "MarkAsRead")
                x.Extract(AssignIDTo, "AssignIDTo")
                x.Extract(Condition, "Condition", True)

                Exit Property
            Catch
                Core.SystemError(ClassName & ".setXML", "")
                Exit Property
            End Try
        End Set
    End Property
End Class

''' <summary>
''' Settings for creating an Exchange appointment through EWSUrl, covering times, attendees,
''' recurrence and reminders.
''' </summary>
Public Class clsActionExAppoint
    Public ID As String = Core.UniqueKey()
    Public ClassName As String = "ExchangeAppointment"
    Public ClassDesc As String = "Create Exchange Appointment"
    Public Enabled As Boolean = True
    Public Condition As String
    Public EWSUrl As String
    Public EWSUsername As String
    Public EWSPassword As String
    Public Subject As String
    Public Body As String
    Public InMailBox As String
    ''' <summary>
    ''' StartDate and EndDate default to the local date at the moment the instance is created, as
    ''' yyyy-MM-dd text. Loading saved XML replaces them.
    ''' </summary>
    Public StartDate As String = Today.ToString("yyyy-MM-dd")
    Public EndDate As String = Today.ToString("yyyy-MM-dd")
    Public StartTime As String
    Public EndTime As String
    Public Attendees As String
    Public AllDayEvent As Boolean
    Public Location As String
    Public IsResponseRequired As Boolean
    ''' <summary>
    ''' FreeBusyStatus starts at 0 and Priority starts at 1; both are stored as numbers, not names.
    ''' </summary>
    Public FreeBusyStatus As Int16
    Public IsRecurring As Boolean
    Public Recurrence As String
    Public Priority As Int16 = 1
    Public ReminderMins As String
    Public TimeZone As String

    Public ReadOnly Property ActionDescription As String
        Get
            Dim x As String
            ' Only the server URL and Subject appear in the summary; all other appointment fields
            ' are kept only in XML.
            x = Core.markupClassDesc(ClassDesc, Condition) _
                & Core.MarkUp(EWSUrl, Core.syntaxColor.Param1) _
                & " " _
                & Core.MarkUp(Subject, Core.syntaxColor.Param2)
            x &= "</TextBlock>"
            ActionDescription = x
        End Get
    End Property
    Public Property XML As String
        Get
            Try
                Dim x As New clsXML
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")
                x.Append(EWSUrl, "EWSUrl")
                x.Append(EWSUsername, "EWSUsername")
                x.AppendPassword(EWSPassword, "EWSPassword")
                x.Append(Subject, "Subject")
                x.Append(Body, "Body")
                x.Append(InMailBox, "InMailBox")
                x.Append(Attendees, "Attendees")
                ' Dates and times are kept and saved as separate text fields, so no date or time
                ' parsing happens here.
                x.Append(StartDate, "StartDate")
                x.Append(StartTime, "StartTime")
                x.Append(EndDate, "EndDate")
                x.Append(EndTime, "EndTime")
                x.Append(AllDayEvent, "AllDayEvent")
                x.Append(Location, "Location")
                x.Append(IsResponseRequired, "IsResponseRequired")
                x.Append(FreeBusyStatus, "FreeBusyStatus")
                x.Append(IsRecurring, "IsRecurring")
                x.Append(Recurrence, "Recurrence")
                x.Append(Priority, "Priority")
                x.Append(ReminderMins, "ReminderMins")
                x.Append(TimeZone, "TimeZone")
                x.AppendXML(Condition, "Condition")
                XML = x.getXML
                Exit Property
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                XML = ""
                Exit Property
            End Try
        End Get
        Set(value As String)
            Try
                Dim x As New clsXML
                x.XML = value

                x.Extract(ID, "ID")
                x.Extract(Enabled, "Enabled")
                x.Extract(EWSUrl, "EWSUrl")
                x.Extract(EWSUsername, "EWSUsername")
                ' The password is read through the same password path used by the Exchange add
                ' action.
                x.Extract(EWSPassword, "EWSPassword", False, True)
                x.Extract(Subject, "Subject")
                x.Extract(Body, "Body")
                x.Extract(InMailBox, "InMailBox")
                x.Extract(Attendees, "Attendees")
                x.Extract(StartDate, "StartDate")
                x.Extract(StartTime, "StartTime")
                x.Extract(EndDate, "EndDate")
                x.Extract(EndTime, "EndTime")
                x.Extract(AllDayEvent, "AllDayEvent")
                x.Extract(Location, "Location")
                x.Extract(IsResponseRequired, "IsResponseRequired")
                x.Extract(FreeBusyStatus, "FreeBusyStatus")
                x.Extract(IsRecurring, "IsRecurring")
                x.Extract(Recurrence, "Recurrence")
                x.Extract(Priority, "Priority")
                x.Extract(ReminderMins, "ReminderMins")
                x.Extract(TimeZone, "TimeZone")
                ' Condition is read last with the embedded-XML flag, matching AppendXML in the
                ' getter.
                x.Extract(Condition, "Condition", True)

                Exit Property
            Catch
                Core.SystemError(ClassName & ".setXML", "")
                Exit Property
            End Try
        End Set
    End Property
End Class
