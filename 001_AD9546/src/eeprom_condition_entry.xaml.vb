' Numeric text box that edits a small condition value stored in named bitfields of the clock view
' model, and keeps its display in step with register changes. Pressing Enter parses the text,
' clamps it to _cond_start through _cond_stop and writes it as hex through SetBitfield, while
' losing focus shows the latched value again. initializeBFStates must first run with update False,
' so that the view model and event manager exist before linkBitfields subscribes to the registers
' behind the linked bitfields. Register_Updated then reloads the display whenever a condition
' field changes.
Imports System.CodeDom.Compiler
Imports ViewModels = Clock.Components.ViewModels
Imports DortaTor.Memory
Imports System
Imports System.Math
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation


''' <summary>
''' Interaction logic for eeprom_condition_entry.xaml
''' </summary>
Partial Public Class eeprom_condition_entry
    Inherits TextBox

#Region "Class Members"
    Dim ClkViewModel As ViewModels.ClockViewModel
    Protected WithEvents _ViewModelEventManager As ViewModelEvent

    ''' <summary>
    ''' Names of the bitfields holding the condition; index 0 is the one read and written by
    ''' default, and every name here is linked for register updates.
    ''' </summary>
    Public _conditionbf(-1) As String
    ''' <summary>
    ''' Inclusive bounds used by extractValue for clamping and shown in the tooltip; the tooltip is
    ''' built in the constructor, so later changes to them appear only if Update_tooltip runs again.
    ''' </summary>
    Public _cond_start As UShort = 0
    Public _cond_stop As UShort = 15
    ''' <summary>
    ''' Last latched value; Nothing makes it 0. extractValue returns it when parsing fails, and it
    ''' is shown again on focus loss.
    ''' </summary>
    Public _current_val As Integer = Nothing


    Protected _symbol As Char

    Protected bgfill As LinearGradientBrush
    Protected fgstroke As SolidColorBrush = New SolidColorBrush()
    Protected _fillstart As Point = New Point(0.5, 0)
    Protected _fillend As Point = New Point(0.5, 1)
    ''' <summary>
    ''' Flattened list of every bitfield name passed to linkBitfields, used to filter register
    ''' update notifications.
    ''' </summary>
    Private linkedBitfieldNames(-1) As String
#End Region

    Public Sub New()
        InitializeComponent()
        Me.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
        Me.Cursor = System.Windows.Input.Cursors.Hand

        Update_tooltip()

        '
        ' Background brush (color)
        '
        bgfill = New LinearGradientBrush()
        bgfill.StartPoint = Me._fillstart
        bgfill.EndPoint = Me._fillend

        ' Add color steps to make final brush
        bgfill.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 0))
        bgfill.GradientStops.Add(New GradientStop(Colors.LightGray, 0.5))
        bgfill.GradientStops.Add(New GradientStop(Colors.Gray, 1))

        '
        ' Lighter grey is unavailable, so we use this
        '
        fgstroke = Brushes.Gray
    End Sub

    Protected Sub Update_tooltip()
        Me.ToolTip = "Click to interface." + Chr(13) + "Press Enter to latch divide value." + Chr(13) + "Condition range: " + Me._cond_start.ToString() + "-" + Me._cond_stop.ToString()
    End Sub

    Overridable Sub entryInput(ByVal val As UInt32)
        Me.Text = FormatNumber(val, 0)
    End Sub

    ''' <summary>
    ''' Parses the text as a decimal integer and clamps it into range, e.g. with 0-15, "20" gives 15
    ''' and "-3" gives 0; text that does not parse (empty, letters, too large for Int64) keeps the
    ''' previous _current_val.
    ''' </summary>
    Overridable Function extractValue() As Object
        Dim val As UInt32 = Me._current_val
        Try
            Dim parsedval As Long = Convert.ToInt64(Me.Text)
            If (Me._cond_start > parsedval) Or (parsedval > Me._cond_stop) Then
                If parsedval < Me._cond_start Then
                    val = Me._cond_start
                Else
                    val = Me._cond_stop
                End If
            Else
                val = parsedval
            End If
        Catch ex As OverflowException
        Catch ex As FormatException
        Catch ex As NullReferenceException
        Catch ex As IndexOutOfRangeException

        End Try


        Return val
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Input.KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Key = Key.Enter Then
            ' Enter latches the clamped value before it is written out as a hex string to the
            ' first condition bitfield.
            Me._current_val = Me.extractValue()
            condition_to_bitfield(Me._current_val)
        End If
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.Windows.RoutedEventArgs)
        Me.Cursor = Cursors.Hand

        MyBase.OnLostFocus(e)
        ' Rewrites the text from the latched value, so edits not confirmed with Enter are
        ' discarded.
        entryInput(Me._current_val)

    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Me.SelectAll()
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnGotKeyboardFocus(e)
        Me.Cursor = Cursors.IBeam
    End Sub

    ''' <summary>
    ''' Reads the condition bitfield at index _i through GetBitfieldValueBuffer and stores it as the
    ''' latched value too, so the box and _current_val agree after each refresh.
    ''' </summary>
    Protected Overridable Function bitfield_to_condition(Optional _i As Integer = 0)
        Dim val As UInt32 = GetBitfieldValueBuffer(Me._conditionbf(_i))
        Me._current_val = val

        Return val
    End Function

    Protected Overridable Sub condition_to_bitfield(ByVal val As UInt16, Optional _i As Integer = 0)
        Try
            ' The value goes out as hex text, e.g. 12 becomes "C"; an empty _conditionbf makes the
            ' index fail, and the write is then silently skipped.
            SetBitfield(Me._conditionbf(_i), Hex(val))
        Catch ex As IndexOutOfRangeException
        End Try
    End Sub

    ''' <summary>
    ''' Loads the current bitfield value into the text, then subscribes to register updates. The
    ''' first call needs update False, since with True the view model and event manager are not
    ''' created for linkBitfields to use.
    ''' </summary>
    Overridable Sub initializeBFStates(Optional update As Boolean = False)
        Me.entryInput(Me.bitfield_to_condition())

        If update = False Then
            Me.instantiateViewModel()
        End If
        Me.associateBitfields()
    End Sub

    Private Sub instantiateViewModel()
        Me.ClkViewModel = GetClockViewModel()
        Me._ViewModelEventManager = New ViewModelEvent(Me.ClkViewModel)
    End Sub

    Protected Overridable Sub associateBitfields()
        Me.linkBitfields({Me._conditionbf})
    End Sub

    ''' <summary>
    ''' Takes an array of string arrays, so overrides can add extra bitfield groups beside the
    ''' condition fields.
    ''' </summary>
    Protected Sub linkBitfields(ByVal nameGroups As Array)
        ' Bitfield-level events are switched off; this control listens to register updates only.
        Me._ViewModelEventManager.BitFieldEventsEnabled = False

        ReDim Me.linkedBitfieldNames(-1)

        Dim total As UShort = 0
        Dim tbf As String()
        For Each tbf In nameGroups
            ' Grows the name list by the size of each group; total is the next free slot, so
            ' groups of 2 and 3 names fill slots 0-4.
            ReDim Preserve Me.linkedBitfieldNames(0 To (Me.linkedBitfieldNames.Length + tbf.Length) - 1)
            Dim bfname As String
            For Each bfname In tbf
                Me.linkedBitfieldNames(total) = bfname
                total += 1
            Next
        Next

        Dim bf(0 To Me.linkedBitfieldNames.Length - 1) As BitField
        Dim regs(-1) As Register
        For i As Integer = 0 To Me.linkedBitfieldNames.Length - 1
            bf(i) = Me.ClkViewModel.GetBitField(Me.linkedBitfieldNames(i))

            'Monitor register
            Dim slice As BitSlice
            ' Each slice's target register is recorded, one entry per slice, so the event manager
            ' reports writes to any register that carries part of a linked bitfield.
            For Each slice In bf(i).Slices
                Dim reg As Register = slice.TargetBinding.Aggregate
                Dim j As Integer = regs.Length
                ReDim Preserve regs(0 To j)
                regs(j) = reg
            Next
        Next
        Me._ViewModelEventManager.regs = regs
        ' Notifications are enabled only after regs is complete.
        Me._ViewModelEventManager.RegisterUpdatedEventsEnabled = True
    End Sub

    ''' <summary>
    ''' Stops register notifications; linkBitfields turns them back on.
    ''' </summary>
    Public Sub disassociateBitfields()
        Me._ViewModelEventManager.RegisterUpdatedEventsEnabled = False
    End Sub

    Protected Overridable Sub bitfield_changed_operations(ByVal name As String)
        ' linkedBitfieldNames may hold extra fields from overrides, but only the condition fields
        ' drive this display.
        If Me._conditionbf.Contains(name) Then
            Me.entryInput(Me.bitfield_to_condition())
        End If
    End Sub

    ''' <summary>
    ''' A register update is mapped back to the bitfields whose slices live in it; only names in
    ''' linkedBitfieldNames reach bitfield_changed_operations, which overrides may extend.
    ''' </summary>
    Private Sub _ViewModelEventManager_Register_Updated(
                            ByVal reg As DortaTor.Memory.Register
                        ) Handles _ViewModelEventManager.Register_Updated
        For Each slice As BitSlice In reg.Slices
            Dim bitfield As BitField = slice.SourceBinding.Aggregate

            If Me.linkedBitfieldNames.Contains(bitfield.Name) Then
                Me.bitfield_changed_operations(bitfield.Name)
            End If
        Next
    End Sub
End Class
