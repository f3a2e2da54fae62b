' A read-only block shows a frequency and derives its powered state from two bitfields.
' Update_fill repaints the text box from IsPowered and _error. Powered blocks get a white fill,
' with a salmon edge and red text when in error. Unpowered blocks get a grey gradient. Frequency
' stores the value, shows it with four decimals and runs the error check.
Imports System
Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Clock Oscillator Control
''' </summary>
Partial Public Class block_display_digsys
    Inherits baseDisplay

#Region "Constructor"
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects
        Me.RenderView(Me.MainCanvas)
        ' The box only displays values: it cannot take focus or typing, and it keeps the arrow
        ' cursor.
        Me.block.Focusable = False
        Me.block.IsReadOnly = True
        Me.block.Foreground = Brushes.Blue
        Me.block.Cursor = Cursors.Arrow
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Freq range: " + Validator.displaystringunits(Me._fmin) + " - " + Validator.displaystringunits(Me._fmaxLimit)
    End Sub

    Public Overrides Sub Update_fill()
        Dim _textbrush As Brush

        ' A fresh brush is built on each call, so gradient stops from an earlier state never pile
        ' up.
        Me.bgfill = New LinearGradientBrush
        Me.bgfill.StartPoint = Me._fillstart
        Me.bgfill.EndPoint = Me._fillend

        If Me.IsPowered Then
            ' With no error, this single stop makes the whole fill solid white. An error adds a
            ' salmon stop at 1.0, which shades the second half of the fill.
            Me.bgfill.GradientStops.Add(New GradientStop(Colors.White, 0.5))

            If Me._error Then
                Me.bgfill.GradientStops.Add(New GradientStop(Colors.Salmon, 1.0))
                Me.fgstroke = Brushes.Red
                _textbrush = Me.fgstroke
            Else
                Me.fgstroke = Brushes.Black
                _textbrush = Brushes.Blue
            End If

        Else
            ' Unpowered: text and border both take the grey stroke.
            Me.bgfill.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 0.0))
            Me.bgfill.GradientStops.Add(New GradientStop(Colors.LightGray, 0.5))
            Me.bgfill.GradientStops.Add(New GradientStop(Colors.Gray, 1.0))
            Me.fgstroke = Brushes.Gray
            _textbrush = Me.fgstroke
        End If

        Me.block.Background = Me.bgfill
        Me.block.BorderBrush = Me.fgstroke
        Me.block.Foreground = _textbrush
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UShort)
        ' Only the given index is stored, but the text always shows _fin and the error check
        ' always uses index 0.
        Me._frequency(index) = _fin
        Me.error_check(0)

        ' The fourth decimal is kept and digit grouping is off, so 1234.5 shows as "1234.5000".
        Me.block.Text = FormatNumber(_fin, 4, , , TriState.False)

        Me.error_check(0)
    End Sub


    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        Dim _powerbit1 As Boolean
        Dim _powerbit2 As Boolean

        _powerbit1 = CBool((DevCommWrapper.GetBitfieldValueBuffer(Me._powerbf(0))))
        _powerbit2 = CBool((DevCommWrapper.GetBitfieldValueBuffer(Me._powerbf(1))))

        ' With active logic set, the block is powered only when both raw bits are 0. Otherwise it
        ' is powered when either bit is 1. For example, bits 0 and 1 give False in the first case
        ' and True in the second. The _i argument is not used.
        If Me._pdActiveLogic Then
            Return ((Not _powerbit1) And (Not _powerbit2))
        Else
            Return ((_powerbit1) Or (_powerbit2))
        End If
    End Function

#End Region

End Class
