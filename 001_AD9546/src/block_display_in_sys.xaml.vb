Partial Public Class block_display_in_sys
    Inherits baseDisplay

    ''' <summary>
    ''' Bitfield names indexed by _i. They must be assigned before Frequency is called.
    ''' </summary>
    Public _freqbf() As String
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.RenderView(MainCanvas)
        block.Focusable = True
        block.IsReadOnly = False
        block.Foreground = System.Windows.Media.Brushes.Blue

    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to interface." + vbCr +
            "Press Enter to latch freq input." + vbCr +
            "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UInt16)
        ' The base update runs first, then the register bitfield is written.
        MyBase.Frequency(_fin, index)
        freq_to_bitfield(_fin, index)
    End Sub

    ''' <summary>
    ''' Updates powerbits.
    ''' </summary>
    ''' <param name="_i">Array index, default = 0</param>
    Protected Overrides Sub power_to_bitfield(ByVal bool As Boolean, Optional _i As Integer = 0)
        ' Writes 1 when _pdActiveLogic is False and 0 when it is True.
        DevCommWrapper.SetBitfield(_powerbf(_i), Hex(Convert.ToInt16(Not _pdActiveLogic)))
    End Sub

    ''' <summary>
    ''' Updates input frequency and FTW bitfields.
    ''' </summary>
    ''' <param name="freq">Input freq. in GHz.  Boundaries between _fmin and _fmaxLimit.</param>
    ''' <param name="_i">gets index i, default = 0</param>
    Protected Overridable Sub freq_to_bitfield(ByVal freq As Double, Optional _i As Integer = 0)
        Dim ftw_holder As UInt64 = 0
        ' Out-of-range input writes nothing, so the register keeps its previous value.
        If freq <= _fmaxLimit And freq >= _fmin Then
            'Freq is within limits. Get ftw.
            ftw_holder = Convert.ToUInt64(freq * 10 ^ 9)
            ' For example, 1.5 GHz gives 1500000000, written as hex 59682F00.
            DevCommWrapper.SetBitfield(_freqbf(_i), Hex(ftw_holder))
        End If
    End Sub

End Class
