' Binding converter that flips the sign of an integer in both directions, so a round trip restores
' the value: 5 becomes -5, then 5 again.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class NegateIntegerConverter
    Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return -CType(value, Integer)
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return -CType(value, Integer)
        End Function
    End Class
End Namespace
