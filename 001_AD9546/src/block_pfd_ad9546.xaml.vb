''' <summary>
''' Models the PFD block: Fout returns the absolute difference of an input-side and a feedback-side
''' frequency chosen by TagMode. Mode 0 compares carriers (_frequency slots 0 and 1), 1 the input
''' tag (slot 2) to the feedback carrier, 2 the input carrier to the feedback tag (slot 3), 3 both
''' tags, and 4 sums the carrier and tag differences. For example, mode 2 with 10 MHz against 10.001
''' MHz gives 1 kHz. Setting TagMode marks the feedback as tagged for modes 2 to 4 and the input for
''' 1, 3 and 4, then reruns error_check, which flags any used frequency outside the
''' tolerance-widened range, or a nonzero TagMode in Pbo loop mode.
''' </summary>
Public Class block_pfd_ad9546

    Private _loopMode As UShort = 0
    Private _tagMode As UShort = 0
    Private _profileRef As channel_profileContainer
    Private modeBfs As New List(Of String)
    Private _inputTagged As Boolean = False
    Private _feedbackTagged As Boolean = False

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _net_io_lindex = 3
        _text = "DPD"
        RenderView(MainCanvas)
    End Sub

    Protected Overrides Function Fout() As Double
        Dim _conf_out As Double = 0.0

        If TagMode = 1 Then
            _conf_out = InputTagRate - FeedbackCarrier
        ElseIf TagMode = 2 Then
            _conf_out = InputCarrier - FeedbackTagRate
        ElseIf TagMode = 3 Then
            _conf_out = InputTagRate - FeedbackTagRate
        ElseIf TagMode = 4 Then
            _conf_out = InputCarrier - FeedbackCarrier + (InputTagRate - FeedbackTagRate)
        Else
            _conf_out = InputCarrier - FeedbackCarrier
        End If
        Return Math.Abs(_conf_out)
    End Function

    ''' <summary>
    ''' The tolerance widens both ends of the _fmin to _fmaxLimit range. A frequency counts as an error only
    ''' beyond _fmaxLimit + _ftolerance or below _fmin - _ftolerance.
    ''' </summary>
    Protected Function ErrorCheckFrequency(freq As Double) As Boolean
        Return _fmaxLimit + _ftolerance < freq Or freq < _fmin - _ftolerance
    End Function
    Protected Function ErrorCheckInputs() As Boolean
        Dim inError As Boolean = ErrorCheckFrequency(InputCarrier) Or ErrorCheckFrequency(FeedbackCarrier)
        If IsInputTagged Then
            inError = inError Or ErrorCheckFrequency(InputTagRate)
        End If
        If IsFeedbackTagged Then
            inError = inError Or ErrorCheckFrequency(FeedbackTagRate)
        End If
        Return inError
    End Function

    Public Overrides Sub error_check(Optional ByVal index As Short = 0)
        MyBase.error_check(index)
        If ErrorCheckInputs() Then ErrorValue = True
        If IsModeInError() Then ErrorValue = True
        Update_fill()
    End Sub

    Protected Function IsModeInError() As Boolean
        If LoopMode = DpllProfileManager.LoopModeType.Pbo Then
            If TagMode = 0 Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function

    Protected Overrides Sub associateBitfields()
        'exploits the structure of bitfieldshifted to design a list of lists of bitfields to iterate over
        linkBitfields(New String()() {_powerbf, modeBfs.ToArray})
    End Sub

    Protected Overrides Sub bitfield_changed_operations(name As String)

    End Sub

    Public Sub LoopMode_Changed(mode As UShort)
        LoopMode = mode
    End Sub

    Public Sub TagMode_Changed(mode As UShort)
        TagMode = mode
    End Sub

    Public ReadOnly Property InputCarrier As Double
        Get
            Return _frequency(0)
        End Get
    End Property

    Public ReadOnly Property FeedbackCarrier As Double
        Get
            Return _frequency(1)
        End Get
    End Property

    Public ReadOnly Property InputTagRate As Double
        Get
            Return _frequency(2)
        End Get
    End Property

    Public ReadOnly Property FeedbackTagRate As Double
        Get
            Return _frequency(3)
        End Get
    End Property

    Public Property LoopMode As UShort
        Get
            Return _loopMode
        End Get
        Set(value As UShort)
            _loopMode = value
            NotifyPropertyChanged("LoopMode")
            Update_nets_freq()
            error_check()
        End Set
    End Property

    Public Property TagMode As UShort
        Get
            Return _tagMode
        End Get
        Set(value As UShort)
            _tagMode = value
            IsFeedbackTagged = If(_tagMode > 1, True, False)
            IsInputTagged = If((_tagMode = 1 Or _tagMode > 2), True, False)
            NotifyPropertyChanged("TagMode")
            Update_nets_freq()
            error_check()
        End Set
    End Property

    Public Property IsInputTagged As Boolean
        Get
            Return _inputTagged
        End Get
        Set(value As Boolean)
            _inputTagged = value
            NotifyPropertyChanged("IsInputTagged")
        End Set
    End Property

    Public Property IsFeedbackTagged As Boolean
        Get
            Return _feedbackTagged
        End Get
        Set(value As Boolean)
            _feedbackTagged = value
            NotifyPropertyChanged("IsFeedbackTagged")
        End Set
    End Property
End Class
