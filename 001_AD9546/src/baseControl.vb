' Draws an arrow: a line ending in a triangular head on the right. Its colours depend on power,
' error state, and a disabled flag. The disabled flag is read from the first name in _controlbf,
' where a value of 1 means disabled, both at initialisation and whenever that bitfield changes.
' Update_fill must run after the flag is read so the arrow shows the new state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class baseControl
    Inherits baseBlock

    Protected _disabled As Boolean = False
    ''' <summary>
    ''' Remembers the last value read from the bitfield that was not 1, starting at 4, so there is a
    ''' value to write back when the control is enabled.
    ''' </summary>
    Public _controlstate As UInt16 = 4
    ''' <summary>
    ''' Empty by default; every access to element 0 is wrapped to catch the IndexOutOfRangeException
    ''' this causes.
    ''' </summary>
    Public _controlbf() As String = {}
    Protected arrow As New Polygon
    Protected ln As New Line
    Protected _pts As New PointCollection

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        arrow.UseLayoutRounding = True
        ln.StrokeThickness = 2
        arrow.StrokeThickness = 1
        ln.X1 = 0
        ln.Y1 = 0.5
        ln.Y2 = 0.5
        ln.HorizontalAlignment = Windows.HorizontalAlignment.Right
        ln.VerticalAlignment = Windows.VerticalAlignment.Center
        arrow.HorizontalAlignment = Windows.HorizontalAlignment.Right
        arrow.VerticalAlignment = Windows.VerticalAlignment.Center
        MainGrid.Children.Add(ln)
        MainGrid.Children.Add(arrow)
    End Sub
    Public Overrides Sub Update_fill()
        ' A new brush is built on each call, so gradient stops never pile up across repaints.
        bgfill = New LinearGradientBrush
        bgfill.StartPoint = _fillstart
        bgfill.EndPoint = _fillend

        ' Unpowered or disabled makes the arrow fully transparent; an error gives a light blue to
        ' salmon fill with a red outline; otherwise the fill runs from light blue to blue with a
        ' blue outline.
        If IsPowered Then
            bgfill.GradientStops.Add(New GradientStop(Colors.LightBlue, 0.5))
            If _error Then
                bgfill.GradientStops.Add(New GradientStop(Colors.Salmon, 1))
                If _disabled Then '_disabled & _error
                    ' Clear drops the stops added above before the single transparent stop is set.
                    bgfill.GradientStops.Clear()                                                    'transparent
                    bgfill.GradientStops.Add(New GradientStop(Colors.Transparent, 0.5))
                    fgstroke = Brushes.Transparent
                Else '!_disabled & _error
                    fgstroke = Brushes.Red
                End If
            Else
                If _disabled Then '_disabled & !_error
                    bgfill.GradientStops.Clear()                                                    'transparent
                    bgfill.GradientStops.Add(New GradientStop(Colors.Transparent, 0.5))
                    fgstroke = Brushes.Transparent
                Else '!_disabled & !_error
                    bgfill.GradientStops.Add(New GradientStop(Colors.Blue, 1))
                    fgstroke = Brushes.Blue
                End If
            End If
        Else
            bgfill.GradientStops.Clear()                                                        'transparent
            bgfill.GradientStops.Add(New GradientStop(Colors.Transparent, 0.5))
            fgstroke = Brushes.Transparent
        End If
        ln.Stroke = fgstroke
        arrow.Stroke = fgstroke
        arrow.Fill = bgfill

    End Sub
    Protected Overrides Sub Update_size()
        _pts.Clear()
        ' Triangle head: its base sits at 0.9 of the width and its tip at the full width, half-way
        ' down; with _ctrlw 40 and _ctrlh 10 the points are (36, 0.25), (36, 10.25) and (40,
        ' 5.25).
        _pts.Add(New Point(_ctrlw * 0.9, 0.25))
        _pts.Add(New Point(_ctrlw * 0.9, _ctrlh + 0.25))
        _pts.Add(New Point(_ctrlw, _ctrlh / 2 + 0.25))
        arrow.Points = _pts
        ' The shaft ends where the head's base begins.
        ln.X2 = _ctrlw * 0.9
        Dim mrg As New Thickness
        ' With right alignment, a negative right margin pushes the arrow out by 1/20 of the width,
        ' which is 2 when _ctrlw is 40.
        mrg.Right = -_ctrlw / 20
        arrow.Margin = mrg

    End Sub
    Protected Overridable Function bitfield_to_control() As Object
        Dim controlvalue As UInt16
        Try
            ' A value of 1 returns True (disabled); any other value is kept in _controlstate and
            ' returns False.
            controlvalue = DevCommWrapper.GetBitfieldValueBuffer(_controlbf(0))
        Catch ex As System.IndexOutOfRangeException
            ' With no bitfield configured, the result depends on the current _controlstate.
            controlvalue = _controlstate 'leave it alone on error
        End Try
        If controlvalue = 1 Then
            Return True
        Else
            _controlstate = controlvalue
            Return False
        End If
    End Function
    ''' <summary>
    ''' True writes hex "0"; False writes _controlstate in hex, so 4 becomes "4". An empty
    ''' _controlbf is silently ignored.
    ''' </summary>
    Protected Overridable Sub control_to_bitfield(bool As Boolean)
        Try
            If bool Then
                DevCommWrapper.SetBitfield(_controlbf(0), Conversion.Hex(0))
            Else
                DevCommWrapper.SetBitfield(_controlbf(0), Conversion.Hex(_controlstate))
            End If
        Catch ex As System.IndexOutOfRangeException
        End Try
    End Sub
    Public Overrides Sub initializeBFStates(Optional update As Boolean = False)
        ' The flag is read before Update_fill so the first paint already shows it.
        _disabled = bitfield_to_control()
        Update_fill()
        MyBase.initializeBFStates(update)
    End Sub
    Protected Overrides Sub associateBitfields()
        linkBitfields(New String()() {_powerbf, _controlbf})
    End Sub
    Protected Overrides Sub bitfield_changed_operations(name As String)
        MyBase.bitfield_changed_operations(name)
        ' Only names in _controlbf trigger a repaint here; the base handles the rest.
        If _controlbf.Contains(name) Then
            _disabled = bitfield_to_control()
            Update_fill()
        End If
    End Sub
End Class
