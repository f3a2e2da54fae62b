' A WPF entry box for a frequency that displays the value to four decimals, colours itself by
' power, error and selection state, and pushes accepted values to linked net objects. Pressing
' Enter in the box passes the text through Validator into Freq. Freq range-checks the value, sets
' ErrorState and notifies Net. The flags power, _error and selected are read only by UpdateFill,
' so each change to them is followed by a redraw.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class input_display
    Inherits System.Windows.Controls.UserControl
    Private power As Boolean = True
    Private _error As Boolean = False
    Private frequency As Double = 0
    Private fmin As Double = 0
    ''' <summary>
    ''' Defaults give a valid range of 0 to 3600 inclusive.
    ''' </summary>
    Private fmax As Double = 3600
    Private selected As Boolean = False

    Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()
        textIN.Text = FormatNumber(frequency, 4, , , TriState.False)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property PowerState As Boolean
        Get
            Return power
        End Get
        Set(value As Boolean)
            If value = power Then Return
            power = value
            UpdateFill()
        End Set
    End Property

    ''' <summary>
    ''' Brushes are rebuilt on each call. Unpowered gray takes precedence over the error colours,
    ''' and the selected blue border overrides any other border colour without changing the fill.
    ''' </summary>
    Public Sub UpdateFill()
        Dim canvasBrush As New LinearGradientBrush()
        Dim borderBrush As New SolidColorBrush
        Dim textbrush As New SolidColorBrush

        If power Then
            canvasBrush.GradientStops.Add(New GradientStop(Colors.White, 0.5))

            If _error Then
                canvasBrush.GradientStops.Add(New GradientStop(Colors.Salmon, 1))
                borderBrush = Brushes.Red
                textbrush = Brushes.DarkRed
            Else
                canvasBrush.GradientStops.Add(New GradientStop(Colors.White, 1))
                borderBrush = Brushes.Black
                textbrush = Brushes.Black
            End If

        Else
            canvasBrush.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 0))
            canvasBrush.GradientStops.Add(New GradientStop(Colors.LightGray, 0.5))
            canvasBrush.GradientStops.Add(New GradientStop(Colors.Gray, 1))
            borderBrush = Brushes.Gray
            textbrush = Brushes.SlateGray
        End If
        If selected Then
            borderBrush = Brushes.DeepSkyBlue
        End If


        textIN.BorderBrush = borderBrush
        textIN.Background = canvasBrush
        textIN.Foreground = textbrush
    End Sub

    Public Property ErrorState As Boolean
        Get
            Return _error
        End Get
        Set(value As Boolean)
            If value = _error Then Return
            _error = value
            UpdateFill()
        End Set
    End Property

    Public Property Min_Freq As Double
        Get
            Return fmin
        End Get
        Set(value As Double)
            fmin = value
        End Set
    End Property
    Public Property Freq As Double
        Get
            Return frequency
        End Get
        Set(value As Double)
            ' Equal values return early, so re-entering an unchanged number neither reformats the
            ' text nor notifies linked nets.
            If frequency = value Then Return
            frequency = value
            ' Digit grouping is off, so 1234.5 shows as 1234.5000 with no separator.
            textIN.Text = FormatNumber(frequency, 4, , , TriState.False)
            ' Comparisons are strict, so values equal to a bound are valid. A later change to
            ' Min_Freq or Max_Freq is not rechecked until Freq changes again.
            If frequency > Max_Freq Then
                ErrorState = True
            ElseIf frequency < Min_Freq Then
                ErrorState = True
            Else
                ErrorState = False
            End If

            'fire notice to connected networks
            Try
                ' Elements are late-bound Objects, so each needs a writable Frequency at run time.
                ' If Net was never set, the loop throws NullReferenceException, which is caught
                ' below.
                For Each cn In linkedNet
                    cn.Frequency = frequency
                Next
            Catch e1 As NullReferenceException
                'nothing linked to this input, suppress message
            End Try
        End Set
    End Property

    Public Property Max_Freq As Double
        Get
            Return fmax
        End Get
        Set(value As Double)
            fmax = value
        End Set
    End Property

    Private Sub textIN_GotFocus(sender As Object, e As RoutedEventArgs) Handles textIN.GotFocus
        selected = True
        UpdateFill()
    End Sub

    Private Sub textIN_IsKeyboardFocusedChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles textIN.IsKeyboardFocusedChanged
        selected = False
        UpdateFill()
    End Sub

    Private Sub textIN_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles textIN.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            selected = False

            ' Rejected text leaves Freq and the typed text untouched. Accepted text is first
            ' normalised, e.g. 12.5 becomes 12.5000, before conversion.
            If Validator.IsDecimal(textIN) Then
                textIN.Text = FormatNumber(textIN.Text, 4, , , TriState.False)
                Freq = Convert.ToDouble(textIN.Text)
            End If
            UpdateFill()
            e.Handled = True
            ' Moving focus to the canvas ends the edit, and Handled keeps Enter from reaching
            ' other handlers.
            Canvas1.Focus()
        End If
    End Sub

    Private Sub textIN_LostFocus(sender As Object, e As RoutedEventArgs) Handles textIN.LostFocus
        selected = False
        UpdateFill()
    End Sub

    Private Sub textIN_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles textIN.MouseDoubleClick
        ' Double-click selects the whole value for retyping and shows the blue border.
        textIN.SelectAll()
        selected = True
        UpdateFill()
    End Sub

    Public linkedNet() As Object

    Public Property Net As Object()
        Get
            Return linkedNet
        End Get
        Set(value As Object())
            linkedNet = value
        End Set
    End Property
End Class
