Imports System.Globalization
Imports System.Windows.Data
Imports Microsoft.Lync.Model

Namespace Converters
''' <summary>
''' Turns a presence value, or an item exposing Availability, into a presence Color.
''' </summary>
Public Class IntToColorConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        'Ensure that the Availability property is present before attempting to get the Color
        If value.ToString.Contains("NewItemPlaceholder") = True Then
            Return Nothing
        End If

        If value.ToString.Contains("ContactItem") = False Then
            Dim AvailabilityStatus As Integer
            ' Late-bound conversion, so the value must convert to Integer.
            AvailabilityStatus = value

            'Instantiate intensive class
            Dim ObjBrushSelectors As New ColorSelectors

            'Return Color ImageSource from availability status
            Return ObjBrushSelectors.AvailabilityColourSelector(AvailabilityStatus)
        Else
            ' Read late-bound. The object must expose an Availability member.
            Dim AvailabilityStatus As Integer = value.Availability

            'Instantiate intensive class
            Dim ObjBrushSelectors As New ColorSelectors

            'Return Color ImageSource from availability status
            Return ObjBrushSelectors.AvailabilityColourSelector(AvailabilityStatus)
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way binding only.
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
