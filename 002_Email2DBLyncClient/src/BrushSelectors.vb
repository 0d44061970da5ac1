' Maps a contact's Lync presence value to a solid brush for display. Each call creates a new
' brush, and a value with no case below returns Nothing.
Imports System.Windows.Media
Imports Microsoft.Lync.Model

Public Class BrushSelectors
    Public Function AvailabilityColourSelector(ByVal AvailabilityValue As ContactAvailability) As SolidColorBrush
        Dim ColorBrush As SolidColorBrush = Nothing

        ' Pairs share one brush: None and Offline give (160,160,160), Busy and BusyIdle give
        ' (238,0,0), and Free and FreeIdle give (0,238,0). DoNotDisturb keeps its own colour here,
        ' unlike the icon mapping in ImageSelectors.
        Select Case AvailabilityValue
            'Offline
            Case ContactAvailability.None, ContactAvailability.Offline
                ColorBrush = New SolidColorBrush(Color.FromRgb(160, 160, 160))

                'Busy
            Case ContactAvailability.Busy, ContactAvailability.BusyIdle
                ColorBrush = New SolidColorBrush(Color.FromRgb(238, 0, 0))

                'Do not disturb
            Case ContactAvailability.DoNotDisturb
                ColorBrush = New SolidColorBrush(Color.FromRgb(191, 62, 255))

                'Away
            Case ContactAvailability.Away
                ColorBrush = New SolidColorBrush(Color.FromRgb(255, 180, 0))

                'Available
            Case ContactAvailability.Free, ContactAvailability.FreeIdle
                ColorBrush = New SolidColorBrush(Color.FromRgb(0, 238, 0))

                'Temporarily away
            Case ContactAvailability.TemporarilyAway
                ColorBrush = New SolidColorBrush(Color.FromRgb(255, 215, 0))

                'Presence not set
            Case ContactAvailability.Invalid
                ColorBrush = New SolidColorBrush(Color.FromRgb(30, 144, 255))
        End Select

        Return ColorBrush
    End Function
End Class
