' A read-only box that shows a master clock frequency and recolours itself from the power and
' error state. The constructor draws the view into MainCanvas and locks the text box so it only
' shows values. Update_fill builds the background gradient and the border and text brushes from
' IsPowered and _error. Frequency stores the value, writes the text between two error checks, and
' then lets Update_fill show the result. bitfield_to_power combines three power bitfields into one
' power state.
Imports System.Windows
Imports System.Windows.Controls

Public Class block_display_mstrclk
    Inherits baseDisplay

    Sub New()
        InitializeComponent()
        RenderView(MainCanvas)
        block.Focusable = False
        block.IsReadOnly = True
        block.Foreground = Media.Brushes.Blue
        block.Cursor = Windows.Input.Cursors.Arrow
    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub Update_fill()
        bgfill = New Media.LinearGradientBrush
        bgfill.StartPoint = _fillstart
        bgfill.EndPoint = _fillend
        Dim tfg As Media.Brush

        ' When powered, only the white stop at 0.5 is always added. With no error that single stop
        ' gives a solid white fill, and an error adds a salmon end.
        If IsPowered Then
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.White, 0.5))
            If _error Then
                bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.Salmon, 1))
                fgstroke = Media.Brushes.Red
                tfg = fgstroke
            Else
                fgstroke = Media.Brushes.Black 'LawnGreen
                ' The border stays black while the value text is blue, which sets this box apart
                ' from plain outputs.
                tfg = Media.Brushes.Blue
            End If
        Else
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.WhiteSmoke, 0)) ' Whitesmoke looks like (0.7 * white + 0.3 * black)
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.LightGray, 0.5)) 'Gray (0.5 * white + 0.5 * black)
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.Gray, 1)) 'DarkGray (0.3 * white + 0.7 * black)
            fgstroke = Media.Brushes.Gray
            tfg = fgstroke

        End If

        block.Background = bgfill
        block.BorderBrush = fgstroke
        block.Foreground = tfg
    End Sub

    Public Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UShort)
        ' The value goes into slot index of _frequency, but the box always shows _fin whatever the
        ' index.
        _frequency(index) = _fin
        error_check(0) 'check if the input entry is within range
        block.Text = Validator.displaystring(_fin, _dec)
        error_check(0) 'update the output entry based on if error
    End Sub

    'set power state based on bitfield value
    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0)
        ' A bitfield counts as set when its buffered value is non-zero, and _powerbf needs at
        ' least three entries here.
        Dim _bf0 As Boolean = DevCommWrapper.GetBitfieldValueBuffer(_powerbf(0)) <> 0
        Dim _bf1 As Boolean = DevCommWrapper.GetBitfieldValueBuffer(_powerbf(1)) <> 0
        Dim _bf2 As Boolean = DevCommWrapper.GetBitfieldValueBuffer(_powerbf(2)) <> 0
        Dim _tempstate As Object
        ' With active-low logic the block is powered only when all three bitfields read zero, so
        ' buffered values 0, 0, 1 give False. Otherwise any one set bitfield powers it.
        If _pdActiveLogic Then '0 = on ==> _active = true
            _tempstate = (Not _bf0) And (Not _bf1) And (Not _bf2)
        Else
            _tempstate = _bf0 Or _bf1 Or _bf2
        End If
        Return _tempstate
    End Function

End Class
