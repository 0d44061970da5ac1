''' <summary>
''' Plain holder for one message field's value and where that value is inserted or copied.
''' </summary>
Public Class clsMessageField
    Public Name As String
    Public Value As String
    Public InsertInto As String
    Public InsertField As String
    Public EnvVar As String
    Public OutlookContactField As String
    Public KeyField As Boolean
    Public FieldType As Short
    Public FieldLength As Integer
End Class
