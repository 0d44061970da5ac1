' Returns a bare Color for each presence value, using the same RGB values as BrushSelectors, for
' bindings that need a Color rather than a brush.
Imports System.Windows.Media
Imports Microsoft.Lync.Model

Public Class ColorSelectors
    Public Function AvailabilityColourSelector(ByVal AvailabilityValue As ContactAvailability) As Color
        ' Starts as the default Color structure, which is what is returned for any presence value
        ' without a case below.
        Dim BrushColor As New Color

        ' Pairs such as None and Offline are separate cases with identical values, so changing a
        ' colour means editing both cases and the matching case in BrushSelectors.
        Select Case AvailabilityValue
            'Offline
            Case ContactAvailability.None
                BrushColor = Color.FromRgb(160, 160, 160)
            Case ContactAvailability.Offline
                BrushColor = Color.FromRgb(160, 160, 160)


                'Busy
            Case ContactAvailability.Busy
                BrushColor = Color.FromRgb(238, 0, 0)
            Case ContactAvailability.BusyIdle
                BrushColor = Color.FromRgb(238, 0, 0)

                'Do not disturb
            Case ContactAvailability.DoNotDisturb
                BrushColor = Color.FromRgb(191, 62, 255)

                'Away
            Case ContactAvailability.Away
                BrushColor = Color.FromRgb(255, 180, 0)

                'Available
            Case ContactAvailability.Free
                BrushColor = Color.FromRgb(0, 238, 0)
            Case ContactAvailability.FreeIdle
                BrushColor = Color.FromRgb(0, 238, 0)

                'Temporarily away
            Case ContactAvailability.TemporarilyAway
                BrushColor = Color.FromRgb(255, 215, 0)

                'Presence not set
            Case ContactAvailability.Invalid
                BrushColor = Color.FromRgb(30, 144, 255)
        End Select

        Return BrushColor
    End Function
End Class
