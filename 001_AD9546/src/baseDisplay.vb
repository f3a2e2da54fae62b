' Shows a frequency in an editable text box bound to the FrequencyInput property of vm. When Enter
' is pressed, the text goes to vm.FrequencyInput, which parses it through UpdateFin and
' GetUserInput into Frequency. Frequency stores the value, tells the binding to refresh, and
' raises ViewModelUpdate. UpdateFreqDownStream handles that event on vm, runs error checks, and
' pushes the value to the nets. Colours follow power and error state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Input

Public Class baseDisplay
    Inherits baseBlock

    ''' <summary>
    ''' Object whose FrequencyInput the box binds to and whose ViewModelUpdate is handled;
    ''' RenderView sets it to the block itself.
    ''' </summary>
    Protected WithEvents vm As baseDisplay
    Public WithEvents block As New TextBox
    ''' <summary>
    ''' Decimal places used when the frequency is formatted for display.
    ''' </summary>
    Protected _dec As Integer = 6

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        block.Width = 80
        block.Height = 25
        block.UseLayoutRounding = True
        block.BorderThickness = New Thickness(1)
        block.HorizontalAlignment = Windows.HorizontalAlignment.Center
        block.VerticalAlignment = Windows.VerticalAlignment.Center
        block.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        block.VerticalContentAlignment = Windows.VerticalAlignment.Center
        block.Cursor = Cursors.Hand
        ' Binds to itself and sizes the control to the 80 by 25 box.
        SetFrequencyBinding(Me)
        Me.Width = block.Width
        Me.Height = block.Height
        'add to canvas
        MainGrid.Children.Add(block)

    End Sub
    ''' <summary>
    ''' Binding works by property name at run time, so obj must expose FrequencyInput for the text
    ''' to show a value.
    ''' </summary>
    Public Sub SetFrequencyBinding(ByRef obj As baseBlock)
        Dim bnd As New Binding With {
            .Path = New PropertyPath("FrequencyInput"),
            .Source = obj
        }
        block.SetBinding(TextBox.TextProperty, bnd)
        ' Because vm is WithEvents, assigning it moves the UpdateFreqDownStream handler onto obj's
        ' ViewModelUpdate event.
        vm = obj
    End Sub
    Protected Overrides Function Fout() As Double
        Return _frequency(_index)
    End Function
    Protected Overrides Sub Update_tooltip()
        ' The range shown runs from _fmin to _fmaxLimit, formatted with 0 decimals.
        ToolTip = ("Click to interface." & Chr(13) &
            "Press Enter to latch freq input." & Chr(13) &
            "Freq range: ") + Validator.displaystringunits(_fmin, 0) +
            " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub
    Public Overrides Sub Update_fill()
        bgfill = New LinearGradientBrush
        bgfill.StartPoint = _fillstart
        bgfill.EndPoint = _fillend
        Dim fgtext As Brush

        ' Powered: a white fill, with a salmon edge, red border and red text on error, or a black
        ' border and blue text otherwise; unpowered: a grey gradient with grey border and text.
        If IsPowered Then
            bgfill.GradientStops.Add(New GradientStop(Colors.White, 0.5))
            If ErrorValue Then
                bgfill.GradientStops.Add(New GradientStop(Colors.Salmon, 1))
                fgstroke = Brushes.Red
                fgtext = fgstroke
            Else
                fgstroke = Brushes.Black
                fgtext = Brushes.Blue
            End If
        Else
            bgfill.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 0))
            bgfill.GradientStops.Add(New GradientStop(Colors.LightGray, 0.5))
            bgfill.GradientStops.Add(New GradientStop(Colors.Gray, 1))
            fgstroke = Brushes.Gray
            fgtext = fgstroke
        End If
        block.Background = bgfill
        block.BorderBrush = fgstroke
        block.Foreground = fgtext
    End Sub
    Protected Overridable Function extractValue()
        ' Unlike GetUserInput, non-numeric text throws here.
        Return Math.Abs(Convert.ToDouble(block.Text))
    End Function

    Public Overrides Sub Frequency(_fin As Double, index As UInt16)
        _frequency(index) = _fin
        ' The notification makes the binding re-read the formatted value; the event triggers the
        ' downstream update.
        NotifyPropertyChanged("FrequencyInput")
        RaiseViewModelUpdate(_fin)

    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        block.Width = _ctrlw
        block.Height = _ctrlh
    End Sub
    Protected Sub UpdateFreqDownStream(value As Double) Handles vm.ViewModelUpdate
        ' Stores the value again, checks errors, then propagates it to the nets.
        _frequency(_index) = value
        error_check(0)
        Update_nets_freq()
    End Sub
    Protected Sub UpdateFin()
        Frequency(GetUserInput(block.Text), _index)
    End Sub
    Protected Function GetUserInput(input As String) As Double
        ' Starts from the current frequency so unparsable text such as "abc" leaves it unchanged;
        ' "-5" is read as 5.
        Dim _fin As Double = _frequency(_index)
        Try
            _fin = Math.Abs(Convert.ToDouble(input))
        Catch ex As FormatException

        Catch ex As NullReferenceException
        End Try
        Return _fin
    End Function
    Public Overridable Property FrequencyInput As String
        Get
            Return Validator.displaystring(_frequency(_index), _dec)
        End Get
        Set(value As String)
            ' The getter returns a formatted value, so after the notification the box shows
            ' normalised text rather than what was typed.
            block.Text = value
            UpdateFin()
        End Set
    End Property
    Public Property _numdec As Double
        Get
            Return _dec
        End Get
        Set(value As Double)
            ' Values below 2 are raised to 2.
            If value < 2 Then value = 2
            _dec = value
            error_check(0)
            Update_tooltip()
        End Set
    End Property
    Protected Sub FrequencyUpdated(freq As Double)
        ' Unlike Frequency, this raises no ViewModelUpdate; the nets are updated before
        ' error_check and the repaint.
        _frequency(_index) = freq
        Update_nets_freq()
        error_check(0)
        Update_fill()
        NotifyPropertyChanged("FrequencyInput")
    End Sub

    Protected Overridable Sub divVal_KeyDown(sender As System.Object, e As KeyEventArgs) Handles block.KeyDown
        If e.Key = Key.Enter Then
            ' Goes through vm, so when the box is bound to another object, that object receives
            ' the input.
            vm.FrequencyInput = block.Text
        End If
    End Sub

    Protected Overridable Sub divEntry_MouseDoubleClick(sender As System.Object, e As MouseButtonEventArgs) Handles block.MouseDoubleClick
        ' Selects everything so a new value replaces the old one.
        block.SelectAll()
    End Sub

    Protected Overridable Sub divVal_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles block.LostKeyboardFocus
        ' Leaving the box only restores the cursor and repaints; the text is not latched, since
        ' only Enter does that.
        block.Cursor = Cursors.Hand
        Update_fill()
    End Sub

    Protected Overridable Sub divVal_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles block.GotKeyboardFocus
        block.Cursor = Cursors.IBeam
    End Sub
End Class
