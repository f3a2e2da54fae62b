' One-way converter that turns any bound value into a Boolean: False for Nothing and True for
' everything else, while ConvertBack always throws.
Imports System.Windows.Data


Public Class NullToBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException("Method ConvertBack() is not implemented by NullToBooleanConverter")
    End Function
End Class
