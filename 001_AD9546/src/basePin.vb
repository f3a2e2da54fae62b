' Draws a circle with a centered text label, used as a pin marker. The label is sized to the
' circle, takes its color from the shared stroke and turns with the control.
Imports System.Windows.Controls, System.Windows.Media, System.Windows

Public Class basePin
    Inherits baseCircle

    ''' <summary>
    ''' The numeric 0 is converted, so the default label reads "0".
    ''' </summary>
    Protected _label As String = 0
    Protected lbl As New Label()

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Center
        lbl.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
        lbl.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
        lbl.FontSize = 10
        Dim _margin As New Thickness
        _margin.Top = 0
        _margin.Bottom = 0
        _margin.Right = 0
        _margin.Left = 0
        lbl.Margin = _margin
        lbl.Padding = _margin
        MainGrid.Children.Add(lbl)
        Me.Focusable = False
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        lbl.Foreground = fgstroke
    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' The label fills the square of the circle's diameter so its text stays centered.
        lbl.Width = _ctrlw
        lbl.Height = _ctrlw
        lbl.Content = _label
    End Sub
    Protected Overrides Sub rotate()
        Dim rt As New RotateTransform
        ' Rotates the label about its own center, half the width, before the base rotation is
        ' applied to the control.
        Dim _r As Double = (_ctrlw / 2)
        rt.Angle = _angle
        rt.CenterX = _r
        rt.CenterY = _r
        lbl.RenderTransform = rt
        MyBase.rotate()
    End Sub
    Public Overridable Property _pinLabel As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
            ' Update_size is what writes the label text, so calling it here refreshes the shown
            ' text.
            Update_size()
        End Set
    End Property
End Class
