' Text block describing one EEPROM sequence step, either a register write range or a command
' opcode. Its fields are public and set from outside. _update_opcode picks the command label from
' a byte, and _update_text recomputes _reg_stop and renders the text, so it must run after fields
' change. RegStartLSByte and RegStartMSByte split the start address into its two bytes.
Imports System.CodeDom.Compiler
Imports ViewModels = Clock.Components.ViewModels
Imports System
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Diagnostics

''' <summary>
''' Interaction logic for eeprom_tb.xaml
''' </summary>
Partial Public Class eeprom_tb
    Inherits TextBlock
#Region "Class Members"
    ''' <summary>
    ''' Zero marks a register write; any other value shows _opcode with the gradient background.
    ''' </summary>
    Public _type As UInt16 = 0 'EEPROM Command or Data
    Public _val As UInt32 = &H80
    Public _opcode As String = "io update"
    Public _reg_start As UInt32 = &H100
    Public _length As UInt32 = 0
    ''' <summary>
    ''' Recomputed by _update_text as _reg_start + _length, so this initial value is overwritten.
    ''' </summary>
    Public _reg_stop As UInt32 = &H101
    Public _bf As Integer = Nothing

    Protected bgfill As LinearGradientBrush
    Protected fgstroke As SolidColorBrush = New SolidColorBrush()
    Protected _fillstart As Point = New Point(0.5, 0)
    Protected _fillend As Point = New Point(0.5, 1)
#End Region

    Public Sub New()
        InitializeComponent()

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

        ' With the defaults this shows "Write R0x100 - R0x100", since _length is 0.
        _update_text()
    End Sub

#Region "Updates"
    Public Sub _update_text()
        ' E.g. start &H100 and length 3 give stop &H103 and the text "Write R0x100 - R0x103".
        Me._reg_stop = Me._reg_start + Me._length

        If Me._type <> 0 Then
            Me.Text = Me._opcode
            Me.Background = bgfill

        Else
            Me.Text = "Write R0x" + Hex(Me._reg_start) + " - R0x" + Hex(Me._reg_stop)
        End If

    End Sub

    ''' <summary>
    ''' Maps a command byte to its label. &amp;HB1-&amp;HBF become "Conditional Tag n", e.g.
    ''' &amp;HB3 gives "Conditional Tag 3", and unlisted values leave _opcode unchanged. The text is
    ''' not refreshed here, so call _update_text afterwards.
    ''' </summary>
    Public Sub _update_opcode(ByVal val)
        If val = &H80 Then
            Me._opcode = "IO Update"
        ElseIf val = &H90 Then
            Me._opcode = "Calibrate all PLLs"
        ElseIf val = &H91 Then
            Me._opcode = "Calibrate SYSCLK"
        ElseIf val = &H92 Then
            Me._opcode = "Calibrate all APLLs"
        ElseIf val = &H93 Then
            Me._opcode = "Calibrate APLL0"
        ElseIf val = &H94 Then
            Me._opcode = "Calibrate APLL1"
        ElseIf val = &H98 Then
            Me._opcode = "Free run all Channels"
        ElseIf val = &H99 Then
            Me._opcode = "Free run Channel 0"
        ElseIf val = &H9A Then
            Me._opcode = "Free run Channel 1"
        ElseIf val = &HA0 Then
            Me._opcode = "Sync all Channels"
        ElseIf val = &HA1 Then
            Me._opcode = "Sync Channel 0"
        ElseIf val = &HA2 Then
            Me._opcode = "Sync Channel 1"
        ElseIf val = &HB0 Then
            Me._opcode = "Clear all Conditions"
        ElseIf (val > &HB0) And (val < &HC0) Then
            Me._opcode = "Conditional Tag " + (val - &HB0).ToString()
        ElseIf val = &HFE Then
            Me._opcode = "Pause Programming Sequence"
        ElseIf val = &HFF Then
            Me._opcode = "End Programming Sequence"
        End If

    End Sub
#End Region

    Public Function RegStartLSByte() As Byte
        Return CByte((Me._reg_start) And &HFF)
    End Function
    Public Function RegStartMSByte() As Byte
        ' Integer division by &H100 drops the low byte, e.g. &H1234 gives &H12 here and &H34 from
        ' RegStartLSByte.
        Return CByte((Me._reg_start \ &H100) And &HFF)
    End Function
End Class
