' Binding converter that turns a control's validation errors into one string, with one line per
' error. It derives from MarkupExtension so it can be written inline in XAML, and each use gets a
' fresh instance. It converts one way only.
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

<ValueConversion(GetType(ReadOnlyObservableCollection(Of ValidationError)), GetType(String))> _
   Public Class ValidationErrorsToStringConverter
    Inherits MarkupExtension
    Implements IValueConverter
    Public Overloads Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return New ValidationErrorsToStringConverter
    End Function

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
      ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
       Implements IValueConverter.Convert

        Dim errors_ As ReadOnlyObservableCollection(Of ValidationError) = _
           TryCast(value, ReadOnlyObservableCollection(Of ValidationError))
        ' An empty collection and a value that is not an error collection both give an empty
        ' string.
        If errors_ IsNot Nothing AndAlso errors_.Count() = 0 Then
            errors_ = Nothing
        End If

        If errors_ Is Nothing Then
            Return String.Empty
        Else

            ' An ErrorContent that is not a String becomes Nothing, which String.Join writes as an
            ' empty entry, so that error shows as a blank line.
            Return String.Join(vbLf, (From e In errors_ Select TryCast(e.ErrorContent, String)).ToArray())
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
      ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
       Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

    
End Class
