Imports System
Imports System.Collections.Generic
Imports Clock.Components
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports DortaTor.Common
Imports DortaTor.Memory
Imports DortaTor.Memory.BitFields

''' <summary>
''' Synthesizer Auxiliary Tags Frequency Input
''' </summary>
Partial Public Class block_display_in_auxnco_tags
    Inherits baseDisplay

#Region "Constructor"

    ' Atributes
    Private Manager As New BaseManager
    ''' <summary>
    ''' Stays Nothing until ConfigureBitfieldReferences runs, and most methods below dereference it.
    ''' </summary>
    Private _auxncoRef As aux_ncoContainer
    Private tagBfs As New List(Of String)

    Private _tagRatio As Double
    ''' <summary>
    ''' Ratio limits stay zero until read from the tag bitfield's UI settings.
    ''' </summary>
    Private _ratioMax As Double = 0
    Private _ratioMin As Double = 0
    Private _ratioOffset As Double = 0

    ' Methods
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me._net_io_lindex = 1
        Me.RenderView(Me.MainCanvas)


        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects
        'Add Text Box, Setup Gradient Fill and Stroke Colors
        Me.block.Focusable = True
        Me.block.IsReadOnly = False
        Me.block.Foreground = Brushes.Blue

    End Sub
    ''' <summary>
    ''' Each call adds the handlers again, so calling it twice delivers every event twice.
    ''' </summary>
    Public Sub SetManager(ByRef mgmt As BaseManager)
        Me.Manager = mgmt
        AddHandler Manager.FreqChanged, AddressOf FrequencyUpdated
        AddHandler Manager.EnableChanged, AddressOf EnableChanged
    End Sub
    ''' <summary>
    ''' Must run before any frequency or bitfield handling. It records the tag bitfield name for
    ''' associateBitfields and copies the ratio limits and display offset.
    ''' </summary>
    Public Sub ConfigureBitfieldReferences(ByRef auxncoRef As aux_ncoContainer)
        Me._auxncoRef = auxncoRef
        Me.tagBfs.Add(Me._auxncoRef.tag_ratio.UniqueName)
        Dim tagSettings As RangeUISettings = Me._auxncoRef.tag_ratio.BitField.UISettings
        Me.RatioMin = tagSettings.DisplayMinimum
        Me.RatioMax = tagSettings.DisplayMaximum
        Me.RatioOffset = tagSettings.DisplayOffset

    End Sub
    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to interface." +
                    ControlChars.Cr + "Press Enter to latch freq input." +
                    ControlChars.Cr + "Freq range: " + Validator.displaystringunits(Me._fmin) + " - " + Validator.displaystringunits(Me._fmaxLimit)
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Index 0 is the requested frequency. Other indexes store an input frequency, then recompute
    ''' the ratio from the current _frequency(0).
    ''' </summary>
    Public Overrides Sub Frequency(_fin As Double, index As UShort)
        'For _first freq input: Sets CoreFreqInput manager property
        If index = 0 Then
            freq_to_bitfield(_fin, index)
            'frequency update also is manager changed event

        Else
            'Sets Input Freq (allows for sync channel input freqs to be set)
            Me._frequency(index) = _fin
            freq_to_bitfield(Me._frequency(0), 0)
            ' frequency update also handeled by BF changed event
        End If



    End Sub
    ''' <summary>
    ''' Powered whenever the raw tag ratio value is nonzero.
    ''' </summary>
    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        Return Not (Me._auxncoRef.tag_ratio.BitField.Data = 0)
    End Function
    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i As Integer = 0)

    End Sub
    ''' <summary>
    ''' Frequency is _frequency(1) / TagRatio, e.g. 100 / 4 = 25. A zero ratio shows 0 instead of
    ''' dividing by zero.
    ''' </summary>
    Protected Sub bitfield_to_freq()
        If Me.TagRatio <> 0 Then
            Me._frequency(_index) = Me._frequency(1) / Me.TagRatio
        Else
            Me._frequency(_index) = 0
        End If
        Me.block.Text = Me._frequency(_index)

        Me.NotifyPropertyChanged("FrequencyInput")
        RaiseViewModelUpdate(Me.Fout)

    End Sub
    ''' <summary>
    ''' Zero picks RatioMin, and anything at or above _frequency(1) picks 1. Within _fmin to _fmaxLimit, the
    ''' rounded quotient is clamped to the limits, e.g. 100 / 30 = 3.33 gives 3. Any other value
    ''' keeps RatioMin.
    ''' </summary>
    Protected Sub freq_to_bitfield(ByVal freq As Double, Optional ByVal _i As Integer = 0)

        Dim newRatio As Double = Me.RatioMin
        If freq = 0 Then
            newRatio = Me.RatioMin
        ElseIf freq >= Me._frequency(1) Then
            newRatio = 1

        ElseIf freq <= Me._fmaxLimit And freq >= Me._fmin Then
            newRatio = Math.Max(Math.Min(Math.Round((Me._frequency(1) / freq)), Me.RatioMax), Me.RatioMin)

        End If

        ' An unchanged ratio writes nothing, so no bitfield change arrives, and the display is
        ' refreshed directly.
        If Not newRatio = Me.TagRatio Then
            Me.TagRatio = newRatio
            ' The register holds the ratio minus the display offset in hex, e.g. ratio 3 with
            ' offset 1 writes "2".
            Me._auxncoRef.tag_ratio.SetBitFieldValue(Hex(Me.TagRatio - Me.RatioOffset))
        Else
            'Typically bf associated with auxncoRef auto updates tag field, but if ratio is at a lim, the target ratio is reset
            Me.bitfield_to_freq()
        End If


    End Sub
    Protected Overrides Sub associateBitfields()

        ' The tag bitfield names are passed to linkBitfields as a single group.
        Me.linkBitfields(New String()() {Me.tagBfs.ToArray})
    End Sub
    Protected Overrides Sub bitfield_changed_operations(name As String)
        If Me.tagBfs.Contains(name) Then
            If name = Me._auxncoRef.tag_ratio.UniqueName Then
                ' Adds back the offset removed when the ratio was written.
                Me.TagRatio = CUInt(Me._auxncoRef.tag_ratio.BitField.Data) + Me.RatioOffset
            End If
            ' Frequency is recomputed before the power, error and fill updates, which depend on
            ' it.
            Me.bitfield_to_freq()
            Me.IsPowered = Me.bitfield_to_power()
            Me.error_check(0)
            Me.Update_fill()

        End If
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' The getter returns the manager's frequency. The setter parses the text and hands it to the
    ''' manager as the user frequency without touching bitfields.
    ''' </summary>
    Public Overrides Property FrequencyInput As String
        Get
            Return Me.Manager.Freq
        End Get
        Set(value As String)
            Me.Manager.UserFreq = Me.GetUserInput(value)
        End Set
    End Property
    Public Property TagRatio As Double
        Get
            Return Me._tagRatio
        End Get
        Set(value As Double)
            Me._tagRatio = value
            Me.NotifyPropertyChanged("TagRatio")
        End Set
    End Property
    Protected Property RatioMax As Double
        Get
            Return Me._ratioMax
        End Get
        Set(value As Double)
            Me._ratioMax = value
        End Set
    End Property
    Protected Property RatioMin As Double
        Get
            Return Me._ratioMin
        End Get
        Set(value As Double)
            Me._ratioMin = value
        End Set
    End Property
    Protected Property RatioOffset As Double
        Get
            Return Me._ratioOffset
        End Get
        Set(value As Double)
            Me._ratioOffset = value
        End Set
    End Property
    Protected Overrides Sub divVal_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles block.KeyDown
        ' Only Enter latches the typed value, and the base key handler is not called.
        If e.Key = Key.Enter Then
            Me.FrequencyInput = Me.block.Text
        End If
    End Sub
#End Region

End Class
