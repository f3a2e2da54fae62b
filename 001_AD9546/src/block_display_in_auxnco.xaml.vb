' Shows and edits the auxiliary NCO frequency, which is stored as a center word and an offset word
' in two bitfields of an aux_ncoContainer. Text latched with Enter goes to the shared Manager
' through FrequencyInput. A frequency pushed through Frequency is scaled and written to both
' bitfields by freq_to_bitfield. A change to either bitfield reloads Center or Offset, and
' bitfield_to_freq then rebuilds the frequency. ConfigureBitfieldReferences must run before
' associateBitfields or any write, because freqBfs starts empty and the container reference starts
' as Nothing.
Imports System.Windows.Input
Imports System.Windows.Media

Class block_display_in_auxnco
    Inherits baseDisplay

    Private Manager As New BaseManager
    Private _auxncoRef As aux_ncoContainer
    Private freqBfs As New List(Of String)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

        block.Focusable = True
        block.IsReadOnly = False
        block.Foreground = Brushes.Blue

    End Sub

    ''' <summary>
    ''' Each call subscribes to the events of the manager it is given and replaces the default
    ''' instance.
    ''' </summary>
    Public Sub SetManager(ByRef mgmt As BaseManager)
        Manager = mgmt
        AddHandler Manager.FreqChanged, AddressOf FrequencyUpdated
        AddHandler Manager.EnableChanged, AddressOf EnableChanged
    End Sub

    Public Sub ConfigureBitfieldReferences(ByRef auxncoRef As aux_ncoContainer)
        _auxncoRef = auxncoRef
        freqBfs.Add(_auxncoRef.freq_center.UniqueName)
        freqBfs.Add(_auxncoRef.freq_offset.UniqueName)
    End Sub

#Region "Input Element Updates"

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to interface." + vbCr +
                    "Press Enter to latch freq input." + vbCr +
                    "Freq range: " + displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0)
    End Sub

#End Region

#Region "Event Handlers"

#End Region

#Region "Page Independent Code"

    Public Overrides Sub Frequency(_fin As Double, ByVal index As UShort)
        MyBase.Frequency(_fin, index)
        freq_to_bitfield(_fin, index)
    End Sub

    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        Return True
    End Function

    ''' <summary>
    ''' Both fields are written as zero whatever the flag is; freq_to_bitfield uses this for a zero
    ''' frequency.
    ''' </summary>
    Protected Overrides Sub power_to_bitfield(ByVal bool As Boolean, Optional ByVal _i As Integer = 0)
        _auxncoRef.freq_center.SetBitFieldValue(Hex(0))
        _auxncoRef.freq_offset.SetBitFieldValue(Hex(0))
    End Sub

    Protected Sub bitfield_to_freq()
        ' One Offset unit weighs 2^16 Center units and the sum is scaled by 2^-40, so Center 0
        ' with Offset 2^24 gives 1 before the Hz_to_MHz factor.
        Dim _fout As Double = (Center + Offset * 2 ^ 16) * 2 ^ (-40) * Hz_to_MHz
        _frequency(_index) = _fout
        NotifyPropertyChanged("FrequencyInput")
        RaiseViewModelUpdate(_fout)
    End Sub

    Protected Sub freq_to_bitfield(ByVal freq As Double, Optional ByVal _i As Integer = 0)
        If freq = 0 Then
            power_to_bitfield(False)
            Exit Sub
        End If

        ' Input outside _fmin.._fmaxLimit is dropped without touching the fields.
        If freq <= _fmaxLimit And freq >= _fmin Then
            ' Assigning to a ULong rounds to a whole count. With Offset at 0 the first branch
            ' stores val·2^16, so Center holds about freq·MHz_to_Hz·2^40, which bitfield_to_freq
            ' scales back down by 2^-40.
            Dim val As ULong = freq * MHz_to_Hz * 2 ^ 24
            If val > Offset Then
                val = val - Offset
                val = Math.Round(val * 2.0 ^ 16)
                Center = val
            Else
                ' A scaled value that is not above the current Offset replaces Offset and clears
                ' Center.
                Offset = val
                Center = 0
            End If

            _auxncoRef.freq_center.SetBitFieldValue(Hex(Center))
            _auxncoRef.freq_offset.SetBitFieldValue(Hex(Offset))
        End If

    End Sub

    Protected Overrides Sub associateBitfields()

        linkBitfields({freqBfs.ToArray})
    End Sub

    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)

        If (freqBfs.Contains(name)) Then

            If (name = _auxncoRef.freq_center.UniqueName) Then
                Center = _auxncoRef.freq_center.BitField.Data
            ElseIf (name = _auxncoRef.freq_offset.UniqueName) Then
                Offset = _auxncoRef.freq_offset.BitField.Data
            End If

            bitfield_to_freq()
            IsPowered = bitfield_to_power()

            error_check()
            Update_fill()

        End If

    End Sub


#End Region

#Region "Dependency Properties"
    ''' <summary>
    ''' Reads come from the Manager, not from the bitfields; writes pass the parsed text to
    ''' Manager.UserFreq.
    ''' </summary>
    Public Overrides Property FrequencyInput() As String
        Get
            Return Manager.Freq
        End Get
        Set(ByVal freq As String)
            Manager.UserFreq = GetUserInput(freq)
        End Set
    End Property

    Private _center As ULong
    Public Property Center() As ULong
        Get
            Return _center
        End Get
        Set(ByVal value As ULong)
            _center = value
            NotifyPropertyChanged("Center")
        End Set
    End Property

    Private _offset As ULong
    Public Property Offset() As ULong
        Get
            Return _offset
        End Get
        Set(ByVal value As ULong)
            _offset = value
            NotifyPropertyChanged("Offset")
        End Set
    End Property

#End Region

#Region " EventHandlers "

    Protected Overrides Sub divVal_KeyDown(sender As Object, e As KeyEventArgs) Handles block.KeyDown
        If e.Key = Key.Return Then
            FrequencyInput = Me.block.Text
        End If
    End Sub

#End Region


End Class
