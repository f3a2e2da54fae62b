' Shows a divider that can be bypassed. A ratio of 1 sets a bypass bit, and any other ratio is
' split between two counter bitfields, high and low. When the ratio is 1, entryInput dims the
' block and shows a line straight through it, then hands on to the base handling. Reading the
' bitfields adds the offset to each counter and sums them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Public Class baseDividerUpDownBypass
    Inherits baseDivider


    ''' <summary>
    ''' Horizontal line across the block's middle, visible only while the ratio is 1.
    ''' </summary>
    Protected _bypass As New Line

    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)

        _bypass.StrokeThickness = 1.0
        MainGrid.Children.Add(_bypass)
    End Sub

    Public Overrides Sub entryInput(ByVal val As Double)
        If val = 1 Then
            _bypass.Visibility = System.Windows.Visibility.Visible
            block.Opacity = 0.3
            divEntry.Opacity = 0.3
        Else
            _bypass.Visibility = Visibility.Hidden
            block.Opacity = 1.0
            divEntry.Opacity = 1.0
        End If

        MyBase.entryInput(val)
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        _bypass.Stroke = fgstroke
    End Sub

    Protected Overrides Sub Update_size()
        MyBase.Update_size()

        _bypass.X1 = 0
        _bypass.X2 = _ctrlw

        _bypass.Y1 = _ctrlh / 2
        _bypass.Y2 = _ctrlh / 2
    End Sub

    Public Overrides Function bitfield_to_divide() As Object
        'dev_comm calls
        Dim bypass_ As Boolean = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0)) <> 0 'bypass
        Dim high_ As Double = CDbl(DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1))) + Convert.ToDouble(_divideoffset)
        Dim low_ As Double = CDbl(DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(2))) + Convert.ToDouble(_divideoffset)

        If bypass_ Then
            Return 1
        Else
            ' With an offset of 0, high 5 and low 6 give a ratio of 11.
            Return high_ + low_
        End If

    End Function

    Public Overrides Sub divide_to_bitfield(val As Double)

        If val = 1 Then
            DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val)) 'bypass set
            'ignore other dividers
        Else
            'divide by 3-32 case
            DevCommWrapper.SetBitfield(_dividebfs(0), Hex(0)) 'No bypass

            'high
            DevCommWrapper.SetBitfield(_dividebfs(1), Hex(Math.Floor((val - (2 * Convert.ToDouble(_divideoffset))) / 2)))

            'low
            DevCommWrapper.SetBitfield(_dividebfs(2), Hex(Math.Ceiling((val - (2 * Convert.ToDouble(_divideoffset))) / 2)))
        End If
    End Sub
End Class
