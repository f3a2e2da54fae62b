' Draws a box labeled "PFD" that takes two input frequencies by index. Beyond the base range
' check, it flags an error when the two inputs disagree by more than a small tolerance. Each
' Frequency call stores the input and rechecks errors. It then passes the output on through
' Update_nets_freq and forwards the value to the linked display at the same index.
Imports System.Windows.Controls, System.Windows.Media, System.Windows, System.Windows.Shapes, System.Windows.Input

Public Class basePfd
    Inherits baseRect

    Protected _text As String = "PFD"
    Private toleranceScalar As Double = 0.0001

    Public _errorbf() As String = {}
    Public _linkeddisplays() As net_display

    Protected textDisplay As New Label
    Sub New()
        MyBase.New()
        _net_io_lindex = 1
    End Sub
    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        textDisplay.FontSize = 12
        textDisplay.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        textDisplay.VerticalAlignment = System.Windows.VerticalAlignment.Center
        textDisplay.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
        textDisplay.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
        textDisplay.Content = _text
        MainGrid.Children.Add(textDisplay)
        textDisplay.Cursor = Cursors.Arrow
    End Sub
    Public Overrides Sub Frequency(_fin As Double, index As UInt16)
        _frequency(index) = _fin
        error_check(index)
        Update_nets_freq()
        ' Any failure of the forward is swallowed, such as having no linked display at that index.
        Try
            _linkeddisplays(index).Frequency(_fin)
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        textDisplay.Foreground = fgstroke
    End Sub
    Protected Overrides Function Fout() As Double
        ' The output is the gap between the two inputs, zero when they match.
        Return Math.Abs(_frequency(0) - _frequency(1))
    End Function
    Protected Function IsFreqConfigInError() As Boolean
        Dim FrequencyDifference = Fout()
        ' The tolerance is 1e-4 of the larger input, capped at 1e-4 absolute: inputs 100 and
        ' 100.00005 give 0.01, which is capped to 0.0001, and their difference of 0.00005 passes.
        Dim ToleranceFrequency = _frequency.Max * toleranceScalar
        If ToleranceFrequency > 0.0001 Then
            ToleranceFrequency = 0.0001
        End If
        Return Math.Abs(FrequencyDifference) > ToleranceFrequency
    End Function
    Public Overrides Sub error_check(Optional index As Int16 = 0)
        MyBase.error_check(index)
        If IsFreqConfigInError() Then
            ' This only sets the flag, so a mismatch adds to whatever the base check, run first,
            ' decided.
            ErrorValue = True
        End If
        Update_fill()
    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
    End Sub
    Public Overrides Property _fmaximum As Double
        Get
            Return MyBase._fmaximum
        End Get
        Set(value As Double)
            MyBase._fmaximum = value
        End Set
    End Property
End Class
