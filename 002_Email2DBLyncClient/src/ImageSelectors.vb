' Maps a presence value to a status icon loaded from the application's packaged Images resources.
' Each call creates a new BitmapImage, and a value without a case returns Nothing.
Imports System.Windows.Media.Imaging
Imports Microsoft.Lync.Model

Public Class ImageSelectors
    Public Function AvailabilityImageSelector(ByVal AvailabilityValue As ContactAvailability) As BitmapImage
        Dim StatusImage As BitmapImage = Nothing

        Select Case AvailabilityValue
            'Offline
            Case ContactAvailability.None, ContactAvailability.Offline
                StatusImage = New BitmapImage(New Uri("pack://application:,,,/Images/GrayLed.ico"))

                'Do not disturb and busy
            Case ContactAvailability.DoNotDisturb, ContactAvailability.Busy, ContactAvailability.BusyIdle
                StatusImage = New BitmapImage(New Uri("pack://application:,,,/Images/RedLed.ico"))

                'Away
            Case ContactAvailability.Away
                StatusImage = New BitmapImage(New Uri("pack://application:,,,/Images/AmberLed.ico"))

                'Available
            Case ContactAvailability.Free, ContactAvailability.FreeIdle
                StatusImage = New BitmapImage(New Uri("pack://application:,,,/Images/GreenLed.ico"))

                'Temporarily away
            Case ContactAvailability.TemporarilyAway
                StatusImage = New BitmapImage(New Uri("pack://application:,,,/Images/YellowLed.ico"))

                'Presence not set
            Case ContactAvailability.Invalid
                ' Invalid gets its own icon, so a contact whose presence is not set stays
                ' distinguishable from an Offline one.
                StatusImage = New BitmapImage(New Uri("pack://application:,,,/Images/BlueLed.ico"))
        End Select

        Return StatusImage
    End Function
End Class
