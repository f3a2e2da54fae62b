Imports System.Windows

''' <summary>
''' Divide-by-one-or-two element that the user toggles by clicking.
''' </summary>
Public Class block_div_two
    Inherits baseDivider

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

        ' override
        _divmax = 2

        ' Make divEntry window not able to select this control, since it is just
        ' propagate click to _click event only
        divEntry.Focusable = False
    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to toggle divide value." + vbCr _
                   + "Div range: " + _divminimum.ToString + "-" + _divmaximum.ToString + vbCr _
                   + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    ''' <summary>
    ''' Flips between divide 1 and 2.
    ''' </summary>
    Protected Overridable Sub _toggledivide()
        Dim divval As Integer

        If bitfield_to_divide() = 1 Then
            divval = 2
        Else
            divval = 1
        End If

        ' The new divide is written; divide_to_bitfield applies any divide offset.
        divide_to_bitfield(divval)
    End Sub

    Private Sub _click(sender As Object, e As RoutedEventArgs) Handles Me.MouseLeftButtonDown
        _toggledivide()
    End Sub
End Class
