''' <summary>
''' Holds one attachment's details and derives name parts from Name. FileNameWithoutExtension cuts
''' at the first dot and then drops any trailing "_(" part, so "report_(2).tar.gz" gives "report",
''' while FileExtension takes the text after the last dot and gives "gz". Data reads the file at
''' Location once and caches it. A failed read goes to SystemError, returns Nothing and leaves
''' DataRead False, so the next access tries again.
''' </summary>
Public Class clsMessageAttachment
    Public Name, ContentType, Location, SavedTo, RenameTo As String
    Public Size As Integer
    Public IsAttachedMessage, IsRelatedItem As Boolean
    Public RelatedContentID As String

    Dim DOT As Short 'Where is the dot?

    Public ReadOnly Property FileNameWithoutExtension As String
        Get
            On Error Resume Next
            DOT = InStr(1, Name, ".")
            Dim w As String
            If DOT > 0 Then w = Mid(Name, 1, DOT - 1) Else w = Name
            DOT = InStrRev(w, "_(")
            If DOT > 0 Then w = Mid(w, 1, DOT - 1)
            Return w
        End Get
    End Property

    Public ReadOnly Property FileExtension As String
        Get
            On Error Resume Next
            DOT = InStrRev(Name, ".")
            If DOT > 0 Then Return Mid(Name, DOT + 1)
        End Get
    End Property

    Dim DataRead As Boolean
    Dim strData As String
    Public ReadOnly Property Data As String
        Get
            On Error GoTo Error_Renamed
            If Not DataRead Then
                strData = ReadFileToString(Location)
                DataRead = True
            End If
            Return strData
Error_Renamed:
            SystemError(NameOf(clsMessageAttachment) & "." & NameOf(Data))
        End Get
    End Property

End Class
