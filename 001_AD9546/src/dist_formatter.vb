Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Formats a bound value with the format string given as the converter parameter ("{0}" when none
''' is given), e.g. a distribution index 1 with "Dist {0}" gives "Dist 1".
''' </summary>
Public Class dist_formatter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return String.Format(culture, If(TryCast(parameter, String), "{0}"), value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
