' Shows a net's frequency as a small text label instead of a drawn line. The label's colour
' follows the power and error state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports DORMELIA.Evaluation

Imports Clock

Public Class net_display
    Inherits baseNet

#Region "declarations"

    Protected lbl As Label = New Label()


#End Region

#Region "constructor"
    Public Sub New()
        InitializeComponent()
        Me.RenderView(MainCanvas)
    End Sub
#End Region

#Region "functions"

    Protected Overrides Sub RenderView(ByVal cv As System.Windows.Controls.Canvas)

        'setup main grid and canvas
        Me.MainGrid.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Me.MainGrid.VerticalAlignment = Windows.VerticalAlignment.Center

        lbl.FontSize = 10

        lbl.HorizontalAlignment = Windows.HorizontalAlignment.Right
        lbl.VerticalAlignment = Windows.VerticalAlignment.Top

        ' This first label is the scaled frequency with its unit text appended; Frequency later
        ' replaces it with displaystringunits output.
        lbl.Content = (_frequency * _scalar).ToString + _units
        lbl.Padding = New Thickness(0)


        ' lbl is created with the field, so it already exists when the base constructor triggers
        ' this override.
        Me.Update_fill()

        Me.MainGrid.Children.Add(lbl)
        Me.DisplayGrid.Children.Add(Me.MainGrid)


        Me.DisplayGrid.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Me.DisplayGrid.VerticalAlignment = Windows.VerticalAlignment.Center

        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Unlike net_control, there is no disabled case: red for error, blue when powered, gray when
    ''' unpowered.
    ''' </summary>
    Public Overrides Sub Update_fill()

        Dim brush As New SolidColorBrush()

        If _power Then
            If _error Then
                brush = Brushes.Red
            Else
                brush = Brushes.Blue
            End If

        Else
            brush = Brushes.Gray
        End If


        lbl.Foreground = brush


    End Sub

    Public Overrides Sub Frequency(ByVal _fin As Double)
        _frequency = _fin
        ' The label is updated before error_check, so any error-driven recolouring applies to the
        ' new text.
        lbl.Content = displaystringunits(_frequency, 2)
        error_check()
    End Sub


#End Region

End Class
