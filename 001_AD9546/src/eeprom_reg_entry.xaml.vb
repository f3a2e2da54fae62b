' Hex text box for a register address bounded by _reg_start and _reg_stop, shown as "0x" plus at
' least four hex digits. Pressing Enter parses the text after the "x", clamps it and displays it
' again. When _sibling is set, the latched value becomes the sibling's lower bound, and a sibling
' holding a smaller value is raised to it. Losing focus restores the latched text.
Imports System.CodeDom.Compiler
Imports ViewModels = Clock.Components.ViewModels
Imports System
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

''' <summary>
''' Interaction logic for eeprom_reg_entry.xaml
''' </summary>
Partial Public Class eeprom_reg_entry
    Inherits TextBox
#Region "Class Members"
    Public _reg_start As UShort = 0
    ''' <summary>
    ''' Upper bound for clamping; 4608 is 0x1200.
    ''' </summary>
    Public _reg_stop As UShort = 4608
    Public _current_val As Integer = Nothing
    ''' <summary>
    ''' Entry whose lower bound follows this one; it is a plain public field set from outside.
    ''' </summary>
    Public _sibling As eeprom_reg_entry

    Protected _symbol As Char = "x"

    Protected bgfill As LinearGradientBrush
    Protected fgstroke As SolidColorBrush = New SolidColorBrush()
    Protected _fillstart As Point = New Point(0.5, 0)
    Protected _fillend As Point = New Point(0.5, 1)
#End Region

    ''' <summary>
    ''' Label text of this entry ("Reg. Start" / "Reg. Stop"), set in frmEEPROM.xaml.
    ''' </summary>
    Public Property _caption As String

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
        Me.ToolTip = "Click to interface." + Chr(13) + "Press Enter to latch divide value."
    End Sub

    Overridable Sub entryInput(ByVal val As UInt32)
        ' Hex pads to four digits, so 0x1A shows as "0x001A"; values above 0xFFFF keep all their
        ' digits.
        Dim strhex As String = Hex(val)
        While strhex.Length < 4
            strhex = "0" + strhex
        End While

        Me.Text = "0" + Me._symbol + strhex
    End Sub

    Overridable Function extractValue() As Object
        Dim val As UInt32 = Me._current_val
        Try
            ' Only the part after the first "x" is parsed as hex; text without "x" throws
            ' IndexOutOfRangeException and, like any parse error, keeps the previous _current_val.
            ' With the default range, "0x2000" (8192) clamps to 4608 and "0x0010" stays 16.
            Dim parsedval As Integer = Convert.ToInt32(Me.Text.Split(New Char() {Me._symbol})(1), 16)
            val = parsedval
            If (Me._reg_start > val) Or (val > Me._reg_stop) Then
                If val < Me._reg_start Then
                    val = Me._reg_start
                Else
                    val = Me._reg_stop
                End If
            End If
        Catch ex As FormatException
        Catch ex As NullReferenceException
        Catch ex As IndexOutOfRangeException
        Catch ex As OverflowException
        Catch ex As ArgumentOutOfRangeException
        End Try

        Return val
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Input.KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Key = Key.Enter Then
            Me._current_val = Me.extractValue()
            entryInput(Me._current_val)

            If Not IsNothing(Me._sibling) Then
                ' The sibling first takes this value, then its own text is parsed again against
                ' the raised lower bound; its old text lies below the new start, so it clamps up,
                ' e.g. entering 0x0200 while the sibling shows 0x0100 makes the sibling 0x0200.
                If Me._current_val > Me._sibling._current_val Then
                    Me._sibling._reg_start = CType(Me._current_val, UInt16)
                    Me._sibling._current_val = Me._current_val

                    Dim newval As UInt32 = Me._sibling.extractValue()
                    Me._sibling.entryInput(newval)
                Else
                    ' When the sibling is already at or above the new start, only its bound moves
                    ' and its value is kept.
                    Me._sibling._reg_start = CType(Me._current_val, UInt16)
                End If
            End If

        End If
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.Windows.RoutedEventArgs)
        Me.Cursor = Cursors.Hand
        ' Unconfirmed edits are replaced by the latched value before the base class handles focus
        ' loss.
        entryInput(Me._current_val)
        MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Me.SelectAll()
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnGotKeyboardFocus(e)
        Me.Cursor = Cursors.IBeam
    End Sub

End Class
