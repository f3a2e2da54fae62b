Imports System.Windows.Controls, System.Windows.Media, System.Windows, System.Windows.Media.Animation, System.Windows.Documents, System.Windows.Input

''' <summary>
''' A limit cell in the frequency limits table. It blinks while one or more error events flag
''' it, and it adds to the shared error count on the main window.
''' </summary>
Public Class basePara
    Inherits System.Windows.Documents.Span

#Region "Parameters"
    Protected _mw As MainWindow = MainWindow.mw
    Protected _blinking As Boolean = False
    Protected _minCells As Paragraph()
    Protected _maxCells As Paragraph()
    Protected _linkedCell As Paragraph
    ''' <summary>
    ''' Counts the error events currently flagging this cell. The shared count on the main
    ''' window goes up only when this count moves from 0 to 1.
    ''' </summary>
    Protected _local_count As Int32 = 0
    Protected _content As String = "200"
    Protected _errorfill As New RadialGradientBrush
    Protected _animation As New Storyboard
#End Region

#Region "Initialization"
    Sub New()

        MyBase.New()
        MyBase.Inlines.Add(_content)
        _errorfill.GradientStops.Add(New GradientStop(Colors.Salmon, 0.05))
        _errorfill.GradientStops.Add(New GradientStop(Colors.Red, 1))
    End Sub
#End Region

#Region "Methods"

    Public Sub Update_Content()
        MyBase.Inlines.Clear()
        MyBase.Inlines.Add(_content)
    End Sub
    ''' <summary>
    ''' Once the table has set ParaType, Status and MetricShift, the cell shows that limit of
    ''' MainWindow.FreqLimits (filled before the window's XAML loads) in Hz. The "s_in" rows differ
    ''' by MetricShift: "metric" is the crystal, "x2" the input doubled.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        Dim limits As FreqChip = If(Status = "min", MainWindow.FreqLimits.min, MainWindow.FreqLimits.max)
        Dim value As Double
        Select Case ParaType
            Case "ref" : value = limits.inputs.ref_diff
            Case "dpfd" : value = limits.dpll.dpd
            Case "apfd" : value = limits.apll.pfd
            Case "vco0" : value = limits.apll.vco(0)
            Case "dist" : value = limits.dist.fin
            Case "outa" : value = limits.dist.fout
            Case "s_in" : value = If(MetricShift = "metric", limits.sysclk.xtal, If(MetricShift = "x2", 2, 1) * limits.sysclk.fin)
            Case "pfd_s" : value = limits.sysclk.pfd
            Case "vco_s" : value = limits.sysclk.vco
        End Select
        content = Format(value / Globals.Hz_to_Default, "#,0")
    End Sub
    Public Sub blink(state As Boolean)
        If state Then
            Try
                ' Only the first error on this cell raises the shared count, so each cell
                ' counts once.
                If _local_count = 0 Then _mw.count += 1
                _local_count += 1
                _mw.tabFrequencyLimits.SetValue(FrameworkElement.StyleProperty, _mw.Resources("FlashingHeader"))
            Catch ex As NullReferenceException
            End Try
        Else
            Try
                If _local_count > 0 Then _local_count -= 1 'Since this item was not part of an error event, even if there is a global error this item may 
                ' The shared count drops by 1 only when this cell's count reaches zero and the
                ' cell was blinking. A cell that was never blinking leaves the shared count
                ' unchanged.
                If _local_count = 0 And _mw.count > 0 Then _mw.count -= Math.Abs(Convert.ToInt16(_blinking))
            Catch ex As NullReferenceException
            End Try
        End If
        ' Set before the count check. It stays true only while this cell still has an error.
        _blinking = True
        ' When the cell clears, the steady animation plays once. The tab's flashing style is
        ' reset only when no cell anywhere is counted.
        If _local_count = 0 Then
            _animation = _mw.Resources("SolidAnimation")
            _animation.RepeatBehavior = New System.Windows.Media.Animation.RepeatBehavior
            _blinking = False
            Me.BeginStoryboard(_animation)
            If _mw.count = 0 Then _mw.tabFrequencyLimits.SetValue(FrameworkElement.StyleProperty, _mw.Resources(Me.DefaultStyleKey))
        ElseIf _local_count = 1 Then
            _animation = _mw.Resources("blinkAnimation")
            _animation.RepeatBehavior = System.Windows.Media.Animation.RepeatBehavior.Forever
            Me.BeginStoryboard(_animation)
        End If
        Update_fill()
    End Sub
    Protected Overridable Sub Update_fill()
        If _blinking Then
            Me.Background = _errorfill
            Me.Cursor = Cursors.Hand
        Else
            Me.Background = Brushes.Transparent
            Me.Cursor = Cursors.IBeam
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A click replays the current animation without repeating, which stops the blink. The
    ''' error background stays until the count changes.
    ''' </summary>
    Private Sub basePara_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Try
            _animation.RepeatBehavior = New System.Windows.Media.Animation.RepeatBehavior
            Me.BeginStoryboard(_animation)
            Me.Cursor = Cursors.IBeam
        Catch ex As NullReferenceException
        End Try
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Which limit this cell shows, as the table sets it: the stage (ParaType, e.g. "ref"), the
    ''' quantity (ValueType), the end of the range (Status, "min" or "max") and the scaling of the
    ''' shown value (MetricShift, e.g. "x2").
    ''' </summary>
    Public Property ParaType As String
    Public Property ValueType As String
    Public Property Status As String
    Public Property MetricShift As String

    Public Property content As String
        Get
            Return _content
        End Get
        Set(value As String)
            ' Rebuilds the inlines only when the text actually changes.
            If value <> _content Then
                _content = value
                Update_Content()
            End If
        End Set
    End Property

#End Region

End Class
