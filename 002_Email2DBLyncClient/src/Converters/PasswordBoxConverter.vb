' Wraps the bound PasswordBox in a PasswordBoxHelper. The value must be a PasswordBox or Nothing,
' otherwise DirectCast throws. ConvertBack always throws, so the binding must be one-way.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Email2DBLyncClient.Helpers

Namespace Converters
Public Class PasswordBoxConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return New PasswordBoxHelper(DirectCast(value, PasswordBox))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New InvalidOperationException("No conversion.")
    End Function
End Class
End Namespace
