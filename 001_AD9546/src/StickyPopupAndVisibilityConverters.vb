' Provides WPF helpers for XAML: a popup that follows its owner window, and a set of value
' converters. The converters turn Booleans, error text or numeric mode values into Visibility, or
' invert a Boolean or Visibility. Each converter returns Nothing when the binding target type is
' not the type it produces. Only the two Invert converters implement ConvertBack; every other
' converter throws NotImplementedException there, so those suit one-way bindings only. Comparisons
' such as value = 1 run on Object values, so they rely on late-bound conversion of whatever the
' binding supplies.
Imports Clock.Components
Imports DortaTor.Memory.Wpf
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Interactivity
Imports System.Windows.Threading
Imports System.Globalization



#Region "Custom Converters For UI XAML Visibility Bindings"
Public Class StickyPopup
    Inherits Popup

    ''' <summary>
    ''' Declared WithEvents so that assigning the window attaches the location and size handlers
    ''' below.
    ''' </summary>
    Private WithEvents _parentWindow As Window

    ''' <summary>
    ''' Defaults to True. The change callback mirrors the value into the private field that the
    ''' window handlers read.
    ''' </summary>
    Public Shared ReadOnly MovesWithWindowProperty As DependencyProperty _
        = DependencyProperty.Register("MovesWithWindow", GetType(Boolean), GetType(StickyPopup), New PropertyMetadata(True, AddressOf OnMovesWithWindowPropertyChanged))
    Private _MovesWithWindow As Boolean = True

    Private Sub StickyPopup_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' The owner window is resolved once, at initialization, from the popup's position in the
        ' visual tree.
        _parentWindow = Window.GetWindow(Me)
    End Sub

    ''' <summary>
    ''' Handles both moves and resizes of the owner window, but only acts while the popup is open
    ''' and following is on.
    ''' </summary>
    Private Sub _parentWindow_LocationChanged(sender As Object, e As EventArgs) Handles _parentWindow.LocationChanged, _parentWindow.SizeChanged
        If IsOpen And _MovesWithWindow Then
            ' Setting the offset away and back leaves it unchanged. Each assignment still makes
            ' the popup recompute its placement, so it jumps to the moved target.
            HorizontalOffset += 1
            HorizontalOffset -= 1
        End If
    End Sub

    Public Property MovesWithWindow As Boolean
        Get
            Return GetValue(MovesWithWindowProperty)
        End Get
        Set(value As Boolean)
            SetValue(MovesWithWindowProperty, value)
        End Set
    End Property

    Private Shared Sub OnMovesWithWindowPropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The property is registered on StickyPopup, so the source is always a StickyPopup
        ' instance.
        TryCast(source, StickyPopup).OnMovesWithWindowChanged(e)
    End Sub

    Private Sub OnMovesWithWindowChanged(e As DependencyPropertyChangedEventArgs)
        ' Any non-Boolean value switches following off.
        If TypeOf e.NewValue Is Boolean Then
            _MovesWithWindow = e.NewValue
        Else
            _MovesWithWindow = False
        End If
    End Sub

End Class

Public Class InvertVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Visible maps to Collapsed. Collapsed or Hidden maps to Visible, so a hidden source still
        ' shows the inverted element.
        Return If(value = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Uses the same mapping as Convert, so the inversion holds in both directions of a two-way
        ' binding.
        Return If(value = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Function
End Class

Public Class InvertBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Boolean) Then Return Nothing
        ' Not is applied to the bound value in both directions, so a two-way binding stays
        ' inverted.
        Return Not value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(Boolean) Then Return Nothing
        Return Not value
    End Function
End Class

'Can be used with items for which visibility should be based upon enable or disable state
Public Class EnableToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' True shows the element. False collapses it, so it gives up its layout space.
        Return If(value, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only: a binding that writes back through this converter throws.
        Throw New NotImplementedException
    End Function
End Class

'Can be used with items for which visibility should be based upon enable or disable state
Public Class EnableToCollapsedVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Uses the same True-to-Visible, False-to-Collapsed mapping as
        ' EnableToVisibilityConverter.
        Return If(value, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
'Can be used with items for which visibility should be based upon enable or disable state
Public Class DisableToCollapsedVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Inverse of the enable converters: True collapses the element and False shows it.
        Return If(value, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class


'Can be used with items for which visibility should be based upon enable or disable state
Public Class EnableToHiddenVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' False uses Hidden rather than Collapsed, so the element keeps its space and the layout
        ' does not shift.
        Return If(value, Visibility.Visible, Visibility.Hidden)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

'Can be used with items for which visibility should be based upon no error state
Public Class ErrorDisplayVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' An empty error string shows the element. Any error text collapses it.
        Return If(value = "", Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class DpllProfileModeToZeroDelayVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Mode 0 collapses the element, and every other mode shows it.
        Return If(value = 0, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

Public Class DpllProfileModeToIntZeroDelayVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Visible only for mode 1.
        Return If(value = 1, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

Public Class DpllProfileModeOutputToExtZeroDelayVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Visible only for mode 3.
        Return If(value = 3, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

Public Class DpllProfileModeToExtZeroDelayVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Visible only for mode 2. Together with the mode 1 and mode 3 converters, each of these
        ' three modes gets its own panel.
        Return If(value = 2, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

Public Class DpllProfileModeToPboVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' The reverse of the zero-delay converter: visible only for mode 0, collapsed otherwise.
        Return If(value <> 0, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

Public Class Ch1DistVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Visible only at value 1. Any other value uses Hidden so that the layout keeps its space.
        Return If(value = 1, Visibility.Visible, Visibility.Hidden)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

Public Class NotCh1DistVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(Visibility) Then Return Nothing
        ' Complement of the converter above for values 0 and 1: visible only at 0, Hidden
        ' otherwise.
        Return If(value = 0, Visibility.Visible, Visibility.Hidden)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

#End Region
