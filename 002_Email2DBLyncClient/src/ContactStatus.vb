''' <summary>
''' Lists five contact presence states; Unknown comes first, so it is the default value zero.
''' </summary>
Public Enum ContactStatus
    Unknown
    Offline
    Away
    Online
    Inactive
End Enum
