' Draws a multiplexer as a trapezoid with one wiper line per input, and only the selected wiper is
' visible. A click computes the next input and passes it to the UpdateUserSelection delegate,
' which must be assigned before the first click. SelectionChanged applies a selection by setting
' _index, refreshing the wipers and updating net frequencies. The power and selection bitfields
' are both linked, so register updates on either one reach bitfield_changed_operations.
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Resources
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports Clock.Components.ViewModels
Imports Clock.Components.Windows
Imports Clock.Components.Behaviors
Imports System.Windows.Interactivity
Imports System.Windows
Imports DortaTor.Memory
Imports Newtonsoft.Json
Imports Microsoft.Win32

Public Class baseMux
    Inherits basePoly

    Public Delegate Sub UserInput(ByVal selection As UShort)
    Public UpdateUserSelection As UserInput
#Region "object definitions"
    Protected _wipers() As System.Windows.Shapes.Line
    Public _selectionbf() As String = New String() {}
#End Region

    Protected Overrides Sub RenderView(ByVal cv As System.Windows.Controls.Canvas)
        ' Wipers are created only when none exist, one for each index from 0 to _net_io_lindex, so
        ' an array that is already set is kept.
        If IsNothing(_wipers) Then
            ReDim _wipers(0 To _net_io_lindex)
            For c As Integer = 0 To _net_io_lindex
                'short code for object instantiation
                _wipers(c) = New Line
            Next
        End If
        For Each wiper As Line In _wipers
            wiper.Cursor = Cursors.Hand
        Next
        MyBase.RenderView(cv)

        For c As Integer = 0 To _net_io_lindex
            MainGrid.Children.Add(_wipers(c))
        Next
        ' The cover is added last, so it lies above the wipers and receives the clicks handled by
        ' _base_click.
        MainGrid.Children.Add(cover)
        cover.Cursor = Cursors.Hand
    End Sub
    Protected Overrides Sub Update_tooltip()
        ToolTip = "Click to change selection." & ControlChars.Cr & "Freq range: " + displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0)

    End Sub
    Public Overrides Sub Update_fill()

        MyBase.Update_fill()

        For c As Integer = 0 To _net_io_lindex
            _wipers(c).Stroke = fgstroke

            If c = _index Then
                _wipers(c).Visibility = Windows.Visibility.Visible
            Else
                _wipers(c).Visibility = Windows.Visibility.Hidden
            End If
        Next
    End Sub
    Protected Overrides Sub Update_size()
        drawMux()
    End Sub
    Protected Overridable Sub drawMux()
        ' The right edge spans 0.2 to 0.8 of the height. With two inputs (_net_io_lindex 1) and a
        ' height of 300, the wipers start at y 60 and y 240 on the left and meet at y 150 on the
        ' right.
        Dim ang As Double = 0.2       'this is a percentage X1 of 90 deg (0.2X1)
            _pts.Clear()
            _pts.Add(New Point(0, 1))
            _pts.Add(New Point(0, _ctrlh - 1))
            _pts.Add(New Point(_ctrlw, (1 - ang) * _ctrlh))
            _pts.Add(New Point(_ctrlw, (ang) * _ctrlh))
            block.Points = _pts
            cover.Points = _pts

            For c As Integer = 0 To _net_io_lindex
                _wipers(c).X1 = 0
                _wipers(c).X2 = _ctrlw
                _wipers(c).Y1 = (ang + c * (1 - 2 * ang) / _net_io_lindex) * _ctrlh
                _wipers(c).Y2 = _ctrlh / 2
            Next


    End Sub
    Protected Overridable Function bitfield_to_selection()
        ' Only the first selection bitfield is read, so _selectionbf must hold at least one name.
        ' A value of zero maps to False and any other value maps to True.
        If DevCommWrapper.GetBitfieldValueBuffer(_selectionbf(0)) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Protected Overridable Sub selection_to_bitfield(ByVal selection As Int32)
    End Sub

    Protected Overrides Sub associateBitfields()
        linkBitfields(New String()() {_powerbf, _selectionbf})
    End Sub

    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)
        MyBase.bitfield_changed_operations(name)
        If _selectionbf.Contains(name) Then
        End If
    End Sub
    Public Sub SelectionChanged(ByVal Selection As UShort)
        ' The modulo wraps out-of-range input. With four inputs (_net_io_lindex 3), a selection of
        ' 5 becomes index 1.
        _index = CUShort(Selection Mod (_net_io_lindex + 1))
        Me.error_check(CShort(_index))
        Update_fill()
        Update_nets_freq()
    End Sub
    Protected Overridable Sub _mux_click()
        ' The next input is chosen cyclically, so from the last input (3 of 0..3) it returns to 0.
        ' _index itself is not changed here.
        UpdateUserSelection(CUShort((_index + 1) Mod (_net_io_lindex + 1)))
        'set the command by calling a delegated subroutine in the mainform, that updates the board and then calls a control update
    End Sub
    Protected Overridable Sub _base_click(sender As Object, e As System.Windows.RoutedEventArgs) Handles block.MouseLeftButtonDown, cover.MouseLeftButtonDown
        _mux_click()
        RaiseClicked()
    End Sub
End Class
