' Triangular block with a channel-number label that starts hidden, and it reacts to clicks. A left
' click on the triangle or the label raises Clicked and then calls _togglepower. That method is
' empty here, so subclasses supply the action.
Imports System.Windows.Controls, System.Windows.Media, System.Windows, System.Windows.Shapes, System.Windows.Input

Public Class baseRecv
    Inherits basePoly

    Protected _clabel As String = "2"
    Protected WithEvents chan_no As New Label()

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        chan_no.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
        chan_no.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
        chan_no.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        chan_no.Visibility = Visibility.Hidden
        chan_no.FontSize = 14
        chan_no.Cursor = Cursors.Hand
        MainGrid.Children.Add(chan_no)
        block.Cursor = Cursors.Hand
    End Sub
    Protected Overridable Sub _togglepower()
    End Sub

    Private Sub _click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chan_no.MouseLeftButtonDown, block.MouseLeftButtonDown
        RaiseClicked()
        _togglepower()
    End Sub
End Class
