' Builds the view of one DPLL profile as a wired block diagram. The constructor gathers the input
' views (references, aux references, aux NCOs, IUTS, cascade and external feedback) into lists and
' links their nets into the source and tag multiplexers, which feed the phase detector, loop
' filter and divider. SetManager then binds the divider entries, combo boxes and multiplexer
' selections to a DpllProfileManager and subscribes to its events, so changes from the manager
' flow back into the blocks. Setting Channel routes the feedback multiplexer and the cascade
' input. SetFrequencyLimits pushes range limits onto blocks and nets, and IsExternal follows the
' loop mode and enables the external feedback inputs.
Imports DortaTor.Hardware
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Interaction logic for level_dpll_profile.xaml
''' 
''' View of a DPLL profile
''' </summary>
Public Class level_dpll_profile
    Inherits baseLevel

    ''' <summary>
    ''' Typed copy of the manager given to SetManager; the setter lambdas and handlers read it, so
    ''' it is Nothing until SetManager has run.
    ''' </summary>
    Private Manager As DpllProfileManager
    ''' <summary>
    ''' Per-kind lists of input views. _source_inputs holds every input wired to the source
    ''' multiplexers, in the order added, and is what SetFrequencyLimits and SourceInUpdated walk.
    ''' </summary>
    Public _source_refs As List(Of level_source_ref) = New List(Of level_source_ref)
    Public _source_auxrefs As List(Of level_source_auxref) = New List(Of level_source_auxref)
    Public _source_auxncos As List(Of level_source_auxnco) = New List(Of level_source_auxnco)
    Public _source_iuts As List(Of level_source_iuts) = New List(Of level_source_iuts)
    Public _source_cascade As List(Of level_source_cascade) = New List(Of level_source_cascade)
    Public _source_inputs As List(Of levelSourceContainer) = New List(Of levelSourceContainer)
    ''' <summary>
    ''' External feedback inputs; _ext_feedback is the combined list that IsExternal enables or
    ''' disables as a group.
    ''' </summary>
    Public _ext_feedback_refs As List(Of level_source_ref) = New List(Of level_source_ref)
    Public _ext_feedback_auxrefs As List(Of level_source_auxref) = New List(Of level_source_auxref)
    Protected _ext_feedback As List(Of levelSourceContainer) = New List(Of levelSourceContainer)

    ''' <summary>
    ''' Compared with _prof_index to produce IsSelected.
    ''' </summary>
    Private _select_index As UShort = 0
    Private _prof_chan As UShort = 0
    Private _prof_index As UShort = 0

    ''' <summary>
    ''' The IsExternal setter keeps these two opposite; assigning IsInternal directly changes only
    ''' _IsInternal and raises no notification.
    ''' </summary>
    Private _IsInternal As Boolean = True
    Private _isExt As Boolean = False

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' This control is displayed within an expander, and all possible components are visible regardless of the state.
        RenderView()

        ' This control contains the src data for displayed data.
        DataContext = Me

        ' Assign the references
        For Each sourceLevel In {refa, refaa, refb, refbb}
            ' The divided output of each reference links to the source mux input at the
            ' reference's Index, and its embedded tag links to the tag mux input at the same
            ' Index, so both muxes share one numbering of inputs.
            Me._source_refs.Add(sourceLevel)
            sourceLevel.source.channel_divider._linkedcnets.Add(Me.mux_source.net_io(sourceLevel.Index))
            sourceLevel.input.embedded._linkedcnets.Add(Me.mux_tag_source.net_io(sourceLevel.Index))
            Me._source_inputs.Add(sourceLevel)
        Next

        ' Assign the auxrefs
        For Each sourceLevel In {auxref0, auxref1, auxref2, auxref3}
            ' Aux references whose AuxRefIndex is not below Globals.NumAuxRefs are neither linked
            ' nor listed, so they take no part in limits or selection; with NumAuxRefs of 2, only
            ' views with AuxRefIndex 0 or 1 are wired.
            If sourceLevel.AuxRefIndex < Globals.NumAuxRefs Then
                Me._source_auxrefs.Add(sourceLevel)
                sourceLevel.source.channel_divider._linkedcnets.Add(Me.mux_source.net_io(sourceLevel.Index))
                sourceLevel.input.embedded._linkedcnets.Add(Me.mux_tag_source.net_io(sourceLevel.Index))
                Me._source_inputs.Add(sourceLevel)
            End If
        Next

        ' Assign AuxNCO
        If Globals.HasAuxNcos Then
            ' Aux NCOs link only to the source mux, not to the tag mux, and only when
            ' Globals.HasAuxNcos is set.
            For Each sourceLevel In {auxnco0, auxnco1}
                Me._source_auxncos.Add(sourceLevel)
                sourceLevel.source._linkedcnets.Add(Me.mux_source.net_io(sourceLevel.Index))
                Me._source_inputs.Add(sourceLevel)
            Next
        End If

        ' Assign IUTS
        If Globals.HasDigitizedClocking Then
            ' IUTS inputs are wired like the aux NCOs, to the source mux only, and only when
            ' Globals.HasDigitizedClocking is set.
            For Each sourceLevel In {iuts0, iuts1}
                Me._source_iuts.Add(sourceLevel)
                sourceLevel.source._linkedcnets.Add(Me.mux_source.net_io(sourceLevel.Index))
                Me._source_inputs.Add(sourceLevel)
            Next
        End If

        ' Assign Cascade
        For Each sourceLevel In {CascadeIn}
            ' The cascade input is only listed here; its Index depends on Channel, so the Channel
            ' setter does its mux linking.
            Me._source_cascade.Add(sourceLevel)
            Me._source_inputs.Add(sourceLevel)
        Next

        ' Assign the external references
        For Each feedback In {ext_refa, ext_refaa, ext_refb, ext_refbb}
            ' External feedback inputs link to the external feedback source and tag muxes instead
            ' of the reference-side muxes.
            Me._ext_feedback_refs.Add(feedback)
            feedback.source.channel_divider._linkedcnets.Add(Me.mux_source_ext_fb.net_io(feedback.Index))
            feedback.input.embedded._linkedcnets.Add(Me.mux_tag_source_ext_fb.net_io(feedback.Index))
            Me._ext_feedback.Add(feedback)
        Next

        ' Assign the external auxrefs
        For Each feedback In {ext_auxref0, ext_auxref1, ext_auxref2, ext_auxref3}
            If feedback.AuxRefIndex < Globals.NumAuxRefs Then
                Me._ext_feedback_auxrefs.Add(feedback)
                feedback.source.channel_divider._linkedcnets.Add(Me.mux_source_ext_fb.net_io(feedback.Index))
                feedback.input.embedded._linkedcnets.Add(Me.mux_tag_source_ext_fb.net_io(feedback.Index))
                Me._ext_feedback.Add(feedback)
            End If
        Next

        ' Config the source multiplexers
        Me.mux_source._linkedcnets = New List(Of net_connector) From {Me.pfd.net_io(0), Me.lf.net_io(0)}

        ' Config tag source multiplexers
        Me.mux_tag_source._linkedcnets = New List(Of net_connector) From {Me.pfd.net_io(2)}

        ' Config external feedback source
        Me.mux_source_ext_fb._linkedcnets = New List(Of net_connector) From {Me.mux_zd_type.net_io(0)}
        Me.mux_source_ext_fb._linkedgnets.Add(Me.net_extZd0)
        Me.mux_source_ext_fb._linkedgnets.Add(Me.net_extZd1)
        Me.mux_source_ext_fb._linkedgnets.Add(Me.net_extZd2)

        ' Config PFD type control
        Me.mux_zd_type._linkedcnets = New List(Of net_connector) From {Me.pfd.net_io(1), Me.lf.net_io(1)}

        ' The mode mux output feeds the divider and its N, M and F entries together.
        Me.mux_mode._linkedgnets = New List(Of net_generic) From {Me.net_modeMuxOut}
        Me.mux_mode._linkedcnets = New List(Of net_connector) From {Me.n.net_io(0), Me.n.nEntry.net_io(0), Me.n.mEntry.net_io(0), Me.n.fEntry.net_io(0)}

        ' Config the feedback tag multiplexers
        Me.mux_tag_source_int_fb._linkedcnets = New List(Of net_connector) From {Me.mux_tag_mode.net_io(1)}
        Me.mux_tag_source_ext_fb._linkedcnets = New List(Of net_connector) From {Me.mux_tag_mode.net_io(2)}

        ' Config the mux source tags
        Me.mux_tag_mode._linkedcnets = New List(Of net_connector) From {Me.pfd.net_io(3)}

        ' Assign the control nets and displays of the pfd
        Me.pfd._linkedcontrolnets = New List(Of net_control) From {Me.net_pfd, Me.net_lf}
        Me.pfd._linkeddisplays = {dpfd_in_carrier, dpfd_fb_carrier, dpfd_in_tag, dpfd_fb_tag}

        ' Assign the net of the divider
        Me.n._linkedgnets = New List(Of net_generic) From {Me.net_n0, Me.net_n1, Me.net_n2}
        Me.n._linkedcnets = New List(Of net_connector) From {Me.mux_zd_type.net_io(1)}

        ' Gives the loop filter a reference to the divider so it can use the divide setting.
        Me.lf.DivRef = n

        _linkedcnets = New List(Of Object) From {n.net_io(0), lf.net_io(0), pfd.net_io(0), Me.muxFb0.net_io(0), Me.muxFb1.net_io(0), Me.mux_mode.net_io(0), mux_zd_type.net_io(0)}

    End Sub

    ''' <summary>
    ''' Replaces, rather than appends to, the mux's net lists: it gets the three internal zero-delay
    ''' nets and drives input 0 of the mode mux. The Channel setter calls it with whichever feedback
    ''' mux the channel selects.
    ''' </summary>
    Protected Sub ConfigureFeedbackMux(ByRef mux As baseMux)
        mux._linkedgnets = New List(Of net_generic) From {Me.net_intZdMuxOut0_ch0, Me.net_intZdMuxOut0_ch1, Me.net_intZdMuxOut1}
        mux._linkedcnets = New List(Of net_connector) From {Me.mux_mode.net_io(0)}

    End Sub

    ''' <summary>
    ''' The assignment to Manager converts mgmt to DpllProfileManager at run time, so a manager of
    ''' another type fails here.
    ''' </summary>
    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Manager = mgmt

        ' Updata the view elements from the manager and events from the views to the manager
        With Me.n.fEntry
            ' Each divider entry follows the same pattern: user edits go through UpdateUserDivide
            ' into the manager property, the binding shows the manager's value in the text box,
            ' and EnableChanged toggles the entry.
            .UpdateUserDivide = Sub(x As String) Manager.Frac = x   'Note set accessor to send to firmware
            Dim bind As New Binding("Frac") With {.Source = Manager}    'Bind to the vm property
            .divEntry.SetBinding(TextBox.TextProperty, bind)                    'own view from .divEntry
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged              'Sets .Enable property of .divEntry
        End With

        With Me.n.mEntry
            .UpdateUserDivide = Sub(x As String) Manager.Modulus = x   'Note set accessor to send to firmware
            Dim bind As New Binding("Modulus") With {.Source = Manager}    'Bind to the vm property
            .divEntry.SetBinding(TextBox.TextProperty, bind)                    'own view from .divEntry
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged              'Sets .Enable property of .divEntry
        End With

        With Me.n.nEntry
            .UpdateUserDivide = Sub(x As String) Manager.BuildoutN = x   'Note set accessor to send to firmware
            Dim bind As New Binding("BuildoutN") With {.Source = Manager}    'Bind to the vm property
            .divEntry.SetBinding(TextBox.TextProperty, bind)                    'own view from .divEntry
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged              'Sets .Enable property of .divEntry
        End With

        With Me.n.nzdEntry
            .UpdateUserDivide = Sub(x As String) Manager.ZeroDelayN = x   'Note set accessor to send to firmware
            Dim bind As New Binding("ZeroDelayN") With {.Source = Manager}    'Bind to the vm property
            .divEntry.SetBinding(TextBox.TextProperty, bind)                    'own view from .divEntry
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged              'Sets .Enable property of .divEntry
        End With

        With Me.n
            .UpdateUserDivide = Sub(x As String) Manager.TotalDivideDisplay = x
            ' OneWay, so edits in the total divide box are not written back by the binding; they
            ' only reach the manager through UpdateUserDivide.
            Dim bind As New Binding("TotalDivideDisplay") With {.Source = Manager, .Mode = BindingMode.OneWay}
            .divEntry.SetBinding(TextBox.TextProperty, bind)
            AddHandler Manager.TotalDivideUpdated, AddressOf .DivideChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged              'Sets .Enable property of .divEntry
        End With

        ' LoopModeUpdated has several handlers: the divider mode here, the PFD and LoopUpdated
        ' further down. All of them run on each loop mode change.
        AddHandler Manager.LoopModeUpdated, AddressOf n.ModeChanged

        With Me.mux_mode
            .UpdateUserSelection = Sub(x As UShort) Manager.HitlessMux = x
            AddHandler Manager.HitlessMuxUpdated, AddressOf .SelectionChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With

        With Me.mux_zd_type
            .UpdateUserSelection = Sub(x As UShort) Manager.ZeroDelayModeMux = x
            AddHandler Manager.ZeroDelayModeMuxUpdated, AddressOf .SelectionChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With

        ' Initialize the source path
        Dim SourceBind As New Binding("SourceCollection") With {.Source = Manager, .Mode = BindingMode.OneTime}
        ' The collection items are shown by Value and selected by Key, so the Source binding below
        ' carries the key. Because the binding is OneTime, SourceCollection is read once and later
        ' replacements are not shown.
        SourcePath.DisplayMemberPath = "Value"
        SourcePath.SelectedValuePath = "Key"
        SourcePath.SetBinding(ComboBox.ItemsSourceProperty, SourceBind)
        SourceBind = New Binding("Source") With {.Source = Manager}
        SourcePath.SetBinding(ComboBox.SelectedValueProperty, SourceBind)
        ' SourceChanged also drives both source muxes below, so the inputs and the two muxes all
        ' show the same selected index.
        AddHandler Manager.SourceChanged, AddressOf Me.SourceInUpdated

        ' Initialize the feedback path
        Dim FeedbackBind As New Binding("FeedbackPathCollection") With {.Source = Manager, .Mode = BindingMode.OneTime}
        FeedbackPath.DisplayMemberPath = "Value"
        FeedbackPath.SelectedValuePath = "Key"
        FeedbackPath.SetBinding(ComboBox.ItemsSourceProperty, FeedbackBind)
        FeedbackBind = New Binding("FeedbackPath") With {.Source = Manager}
        FeedbackPath.SetBinding(ComboBox.SelectedValueProperty, FeedbackBind)

        ' Update the source mux control with manager
        With Me.mux_source
            AddHandler Manager.SourceChanged, AddressOf .SelectionChanged
        End With

        With Me.mux_tag_source
            AddHandler Manager.SourceChanged, AddressOf .SelectionChanged
        End With

        ' FeedbackMux is evaluated here using the current Channel, so only the mux chosen at that
        ' moment gets these handlers. The empty lambda means user selections on it are not sent
        ' anywhere.
        With Me.FeedbackMux
            .UpdateUserSelection = Sub(x As UShort)
                                   End Sub
            ' The internal zero-delay source event drives both this mux and the internal feedback
            ' tag mux, keeping their selections equal.
            AddHandler Manager.IntZeroDelaySourceMuxUpdated, AddressOf .SelectionChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With

        With Me.mux_tag_source_int_fb
            AddHandler Manager.IntZeroDelaySourceMuxUpdated, AddressOf .SelectionChanged
        End With

        With Me.mux_tag_mode
            AddHandler Manager.TagFeedbackMuxUpdated, AddressOf .SelectionChanged
        End With

        With Me.mux_source_ext_fb
            ' As with the internal feedback mux, a user selection here is not forwarded; the
            ' selection comes only from ExtZeroDelaySourceMuxUpdated.
            .UpdateUserSelection = Sub(x As UShort)
                                   End Sub
            AddHandler Manager.ExtZeroDelaySourceMuxUpdated, AddressOf .SelectionChanged
        End With

        With Me.mux_tag_source_ext_fb
            AddHandler Manager.ExtZeroDelaySourceMuxUpdated, AddressOf .SelectionChanged
        End With

        ' The PFD follows enable, tag mode and loop mode changes from the manager.
        AddHandler Manager.EnableChanged, AddressOf Me.pfd.EnableChanged
        AddHandler Manager.TagModeUpdated, AddressOf Me.pfd.TagMode_Changed
        AddHandler Manager.LoopModeUpdated, AddressOf Me.pfd.LoopMode_Changed

        ' Set the parameters
        With Me.lf
            ' The loop filter's bandwidth box is bound to Bandwidth. It also tracks the total
            ' divide, because TotalDivideUpdated reaches it as well as the divider.
            .UpdateUserBandwidth = Sub(x As String) Manager.Bandwidth = x
            Dim bind As New Binding("Bandwidth") With {.Source = Manager}
            .divEntry.SetBinding(TextBox.TextProperty, bind)
            AddHandler Manager.BandwidthUpdated, AddressOf .BandwidthChanged
            AddHandler Manager.TotalDivideUpdated, AddressOf .DivideChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged

        End With

        ' The loop mode decides IsExternal, and the external zero-delay source index is passed on
        ' to every external feedback input.
        AddHandler Manager.LoopModeUpdated, AddressOf LoopUpdated
        AddHandler Manager.ExtZeroDelaySourceMuxUpdated, AddressOf ExternalFeedbackUpdated


    End Sub

    ''' <summary>
    ''' Inputs receive the whole limits object. The rest is assigned in stages, and a later stage
    ''' overwrites an earlier one on the same object. FeedbackMux is read at call time, so its
    ''' result depends on Channel.
    ''' </summary>
    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        Dim tmin, tmax As Double

        'Set the support for references
        For Each ref In Me._source_inputs
            ref.setFrequencyLimits(limits)
        Next

        'Set the support for ext fb
        For Each ref In Me._ext_feedback
            ref.setFrequencyLimits(limits)
        Next

        ' Get the limit for nd
        tmin = limits.Min.Dpll.Ndiv
        tmax = limits.Max.Dpll.Ndiv

        'Set support for nd
        Dim blocks As New List(Of baseBlock) From {FeedbackMux, mux_mode}
        ' The Ndiv range goes to the generic nets of the feedback and mode muxes only.
        For Each b In blocks
            For Each gn In b._linkedgnets
                gn._fminimum = tmin
                gn._fmaximum = tmax
            Next
        Next

        ' The divider is added after the net loop, so the block ranges get Ndiv but the divider's
        ' own nets do not.
        blocks.Add(Me.n)
        For Each b In blocks
            b._fminimum = tmin
            b._fmaximum = tmax
        Next

        'Get the limit for control
        tmin = limits.Min.Control
        tmax = limits.Max.Control

        blocks = New List(Of baseBlock) From {Me.pfd, Me.lf}
        For Each b In blocks
            ' The control range applies to the control nets of the PFD and loop filter, while the
            ' block ranges of these two are set to Dpd just below.
            For Each cn In b._linkedcontrolnets
                cn._fminimum = tmin
                cn._fmaximum = tmax
            Next
        Next

        'Get the limit for ndpe
        tmin = limits.Min.Dpll.Dpd
        tmax = limits.Max.Dpll.Dpd

        'Set support for ndpe
        blocks.Add(Me.mux_source_ext_fb)
        blocks.Add(Me.mux_zd_type)
        For Each b In blocks
            b._fminimum = tmin
            b._fmaximum = tmax
        Next

        ' Adding the divider here gives its nets, and the external mux's zero-delay nets, the Dpd
        ' range.
        blocks.Add(Me.n)
        For Each b In blocks
            For Each gn In b._linkedgnets
                gn._fminimum = tmin
                gn._fmaximum = tmax
            Next
        Next


    End Sub

    ''' <summary>
    ''' Changing Index raises IsSelected, since IsSelected depends on it; no notification is raised
    ''' for Index itself.
    ''' </summary>
    Public Property Index As UShort
        Get
            Return _prof_index
        End Get
        Set(ByVal value As UShort)
            _prof_index = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property

    Public Property Channel As UShort
        Get
            Return _prof_chan
        End Get
        Set(ByVal value As UShort)
            ' ConfigureFeedbackMux runs on every assignment and rebuilds that mux's lists.
            _prof_chan = value
            ConfigureFeedbackMux(Me.FeedbackMux)

            ' Configure cascade
            Me.CascadeIn.Index = 5US - _prof_chan
            ' These Add calls append, so each Channel assignment adds another link without
            ' removing earlier ones.
            Me.CascadeIn.mux_inactive_profile._linkedcnets.Add(Me.mux_source.net_io(Me.CascadeIn.Index))
            Me.CascadeIn.mux_tag_inactive_profile._linkedcnets.Add(Me.mux_tag_source.net_io(Me.CascadeIn.Index))

            NotifyPropertyChanged("Channel")
        End Set
    End Property

    Public ReadOnly Property FeedbackMux As baseMux
        Get
            ' Channel 0 selects muxFb0; any other channel selects muxFb1.
            Return If(Me.Channel = 0, muxFb0, muxFb1)
        End Get
    End Property

    Public Property SelectedIndex As UShort
        Get
            Return _select_index
        End Get
        Set(ByVal value As UShort)
            _select_index = value
            NotifyPropertyChanged("IsSelected")
        End Set
    End Property

    Public ReadOnly Property IsSelected As Boolean
        Get
            ' Both fields start at 0, so a new view reports itself as selected.
            Return (_select_index = _prof_index)
        End Get
    End Property

    Public Property IsInternal As Boolean
        Set(ByVal value As Boolean)
            _IsInternal = value
        End Set
        Get
            Return _IsInternal
        End Get
    End Property


    Public Property IsExternal As Boolean
        Get
            Return _isExt
        End Get
        Set(ByVal value As Boolean)
            ' Acts only on a real change: it flips both flags, notifies both names, and sets
            ' Enable on every external feedback input to the new value.
            If value <> _isExt Then
                _isExt = value
                IsInternal = Not value
                NotifyPropertyChanged("IsExternal")
                NotifyPropertyChanged("IsInternal")
                For Each f In Me._ext_feedback
                    f.Enable = value
                Next
            End If

        End Set
    End Property

    ''' <summary>
    ''' Passes the manager's selected source index to every input, so each input can tell whether it
    ''' is the one selected.
    ''' </summary>
    Public Sub SourceInUpdated(ByVal value As UShort)
        For Each e In Me._source_inputs
            e.SelectedIndex = value
        Next
    End Sub

    Public Sub LoopUpdated(ByVal value As UShort)
        ' Only the ExtZd loop mode makes the profile external; every other mode sets it internal.
        IsExternal = (value = DpllProfileManager.LoopModeType.ExtZd)
    End Sub

    ''' <summary>
    ''' Sends the external zero-delay source index to every external feedback input.
    ''' </summary>
    Public Sub ExternalFeedbackUpdated(ByVal value As UShort)
        For Each e In Me._ext_feedback
            e.SelectedIndex = value
        Next
    End Sub

End Class
