''' <summary>
''' Builds part of a named tree of register-field containers. Each class derives from
''' hierarchyContainer and passes its name, JSON name, index and parent to the base constructor,
''' along with a fixed false. It then creates one BitFieldContainer per field, with itself as
''' parent, and files it in _BitFields under that field's JsonName. Nested containers go into
''' _Levels the same way, and fixed-size groups of sibling containers go into _Arrays under a
''' literal key. Generic code can therefore walk the tree through these collections, while callers
''' use the typed public members directly. Every constructor ends with SyncExists, after all of its
''' children are registered.
''' </summary>
Public Class Dclk_SourceContainer
    Inherits hierarchyContainer
    
    Public fill As BitFieldContainer
    
    Public flags As BitFieldContainer
    
    Public nanoseconds As BitFieldContainer
    
    Public overfill As BitFieldContainer
    
    Public seconds As BitFieldContainer
    
    Public source As BitFieldContainer
    
    Public subseconds As BitFieldContainer
    
    Public timecode As BitFieldContainer
    
    ''' <summary>
    ''' The incoming parent is only forwarded to the base constructor; each child created below gets
    ''' Me as its parent, so every nested container adds one level of depth to the tree.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        ' Each field is created and then immediately keyed by its own JsonName, so the collection
        ' key and the object's JsonName always agree; changing the second constructor argument
        ' changes the lookup key too.
        Me.fill = New BitFieldContainer("fill", "Fill", Me)
        Me._BitFields.Add(Me.fill.JsonName, Me.fill)
        Me.flags = New BitFieldContainer("flags", "Flags", Me)
        Me._BitFields.Add(Me.flags.JsonName, Me.flags)
        Me.nanoseconds = New BitFieldContainer("nanoseconds", "Nanoseconds", Me)
        Me._BitFields.Add(Me.nanoseconds.JsonName, Me.nanoseconds)
        Me.overfill = New BitFieldContainer("overfill", "Overfill", Me)
        Me._BitFields.Add(Me.overfill.JsonName, Me.overfill)
        Me.seconds = New BitFieldContainer("seconds", "Seconds", Me)
        Me._BitFields.Add(Me.seconds.JsonName, Me.seconds)
        Me.source = New BitFieldContainer("source", "Source", Me)
        Me._BitFields.Add(Me.source.JsonName, Me.source)
        Me.subseconds = New BitFieldContainer("subseconds", "Subseconds", Me)
        Me._BitFields.Add(Me.subseconds.JsonName, Me.subseconds)
        Me.timecode = New BitFieldContainer("timecode", "Timecode", Me)
        Me._BitFields.Add(Me.timecode.JsonName, Me.timecode)
        ' Runs last, so it sees all eight bit fields already registered; moving it above the Add
        ' calls would run it against a partly filled container.
        Me.SyncExists
    End Sub
End Class

''' <summary>
''' The public member names (skew_sel_0, skew_tag_1, ...) differ from the names passed to
''' BitFieldContainer, so code that finds these fields through _BitFields must use keys such as
''' SrcRef or TagEnMeas, not the member names.
''' </summary>
Public Class Dclk_SkewContainer
    Inherits hierarchyContainer
    
    Public skew_sel_0 As BitFieldContainer
    
    Public skew_sel_1 As BitFieldContainer
    
    Public skew_tag_0 As BitFieldContainer
    
    Public skew_tag_1 As BitFieldContainer
    
    Public skew_window As BitFieldContainer
    
    Public skew_drift As BitFieldContainer
    
    Public skew_drift_full As BitFieldContainer
    
    Public skew_offset As BitFieldContainer
    
    Public skew_offset_full As BitFieldContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        ' The _0 members are registered under the ...Ref names and the _1 members under the
        ' ...Meas names: skew_sel_0 is SrcRef, skew_sel_1 is SrcMeas, skew_tag_0 is TagEnRef and
        ' skew_tag_1 is TagEnMeas.
        Me.skew_sel_0 = New BitFieldContainer("src_ref", "SrcRef", Me)
        Me._BitFields.Add(Me.skew_sel_0.JsonName, Me.skew_sel_0)
        Me.skew_sel_1 = New BitFieldContainer("src_meas", "SrcMeas", Me)
        Me._BitFields.Add(Me.skew_sel_1.JsonName, Me.skew_sel_1)
        Me.skew_tag_0 = New BitFieldContainer("tag_en_ref", "TagEnRef", Me)
        Me._BitFields.Add(Me.skew_tag_0.JsonName, Me.skew_tag_0)
        Me.skew_tag_1 = New BitFieldContainer("tag_en_meas", "TagEnMeas", Me)
        Me._BitFields.Add(Me.skew_tag_1.JsonName, Me.skew_tag_1)
        Me.skew_window = New BitFieldContainer("window", "Window", Me)
        Me._BitFields.Add(Me.skew_window.JsonName, Me.skew_window)
        ' drift and drift_full, and likewise offset and offset_full, are separate entries with
        ' distinct keys; nothing in this class links an entry to its _full partner.
        Me.skew_drift = New BitFieldContainer("drift", "Drift", Me)
        Me._BitFields.Add(Me.skew_drift.JsonName, Me.skew_drift)
        Me.skew_drift_full = New BitFieldContainer("drift_full", "DriftFull", Me)
        Me._BitFields.Add(Me.skew_drift_full.JsonName, Me.skew_drift_full)
        Me.skew_offset = New BitFieldContainer("offset", "Offset", Me)
        Me._BitFields.Add(Me.skew_offset.JsonName, Me.skew_offset)
        Me.skew_offset_full = New BitFieldContainer("offset_full", "OffsetFull", Me)
        Me._BitFields.Add(Me.skew_offset_full.JsonName, Me.skew_offset_full)
        Me.SyncExists
    End Sub
End Class

''' <summary>
''' Single child containers are stored in _Levels under their JSON names, while Uts and Iuts are
''' fixed-size arrays registered in _Arrays under literal keys. Array elements get their position as
''' the index string.
''' </summary>
Public Class DclkContainer
    Inherits hierarchyContainer
    
    Public Domain As Dclk_DomainContainer
    
    ''' <summary>
    ''' The arrays are public fields but are also handed to _Arrays; assigning a new array to _Uts
    ''' or _Iuts after construction would leave _Arrays holding the old array object.
    ''' </summary>
    Public _Uts() As Dclk_UtsContainer
    
    Public _Iuts() As Dclk_IutsContainer
    
    Public Sink As Dclk_SinkContainer
    
    ''' <summary>
    ''' Source and Skew are instances of the two container classes defined earlier in this file, so
    ''' their bit fields sit one level below this container.
    ''' </summary>
    Public Source As Dclk_SourceContainer
    
    Public Skew As Dclk_SkewContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        ' Single levels get an empty index string, unlike array elements, which get "0", "1" and
        ' so on.
        Me.Domain = New Dclk_DomainContainer("Domain", "Domain", "", Me)
        Me._Levels.Add(Me.Domain.JsonName, Me.Domain)
        ' A Visual Basic array declaration gives the upper bound, so (8) creates nine elements,
        ' indices 0 through 8, each built with its own position as text; for example, _Uts(8) is
        ' the element created with index "8".
        Me._Uts = New Dclk_UtsContainer(8) {New Dclk_UtsContainer("Uts", "Uts", "0", Me), New Dclk_UtsContainer("Uts", "Uts", "1", Me), New Dclk_UtsContainer("Uts", "Uts", "2", Me), New Dclk_UtsContainer("Uts", "Uts", "3", Me), New Dclk_UtsContainer("Uts", "Uts", "4", Me), New Dclk_UtsContainer("Uts", "Uts", "5", Me), New Dclk_UtsContainer("Uts", "Uts", "6", Me), New Dclk_UtsContainer("Uts", "Uts", "7", Me), New Dclk_UtsContainer("Uts", "Uts", "8", Me)}
        Me._Arrays.Add("Uts",Me._Uts)
        ' Upper bound 1 gives two elements, built with indices "0" and "1".
        Me._Iuts = New Dclk_IutsContainer(1) {New Dclk_IutsContainer("Iuts", "Iuts", "0", Me), New Dclk_IutsContainer("Iuts", "Iuts", "1", Me)}
        Me._Arrays.Add("Iuts",Me._Iuts)
        Me.Sink = New Dclk_SinkContainer("Sink", "Sink", "", Me)
        Me._Levels.Add(Me.Sink.JsonName, Me.Sink)
        Me.Source = New Dclk_SourceContainer("Source", "Source", "", Me)
        Me._Levels.Add(Me.Source.JsonName, Me.Source)
        Me.Skew = New Dclk_SkewContainer("Skew", "Skew", "", Me)
        Me._Levels.Add(Me.Skew.JsonName, Me.Skew)
        ' Every nested constructor above has already run its own SyncExists, so the children are
        ' synced before this level is.
        Me.SyncExists
    End Sub
    
    ''' <summary>
    ''' Indexes the array directly, with no range check of its own. The UInt16 parameter cannot be
    ''' negative, and any index of 9 or more fails with the runtime's IndexOutOfRangeException; for
    ''' example, Uts(3) returns the element built with index "3".
    ''' </summary>
    Public Function Uts(ByVal index As UInt16) As Dclk_UtsContainer
        Return Me._Uts(index)
    End Function
    
    ''' <summary>
    ''' Same direct lookup over the two-element array: only 0 and 1 are valid, and 2 or more raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function Iuts(ByVal index As UInt16) As Dclk_IutsContainer
        Return Me._Iuts(index)
    End Function
End Class

''' <summary>
''' Flat container of thirty-one bit fields with no nested levels or arrays; each registered name is
''' its member name, and each key is that name in PascalCase without underscores.
''' </summary>
Public Class sysclk_compContainer
    Inherits hierarchyContainer
    
    Public channel_error_src As BitFieldContainer
    
    ''' <summary>
    ''' open_coefficient_0 is a single field, while coefficients 1 to 5 are each split into separate
    ''' _exp and _sig entries; nothing here ties an _exp entry to its matching _sig entry.
    ''' </summary>
    Public open_coefficient_0 As BitFieldContainer
    
    Public open_coefficient_1_exp As BitFieldContainer
    
    Public open_coefficient_1_sig As BitFieldContainer
    
    Public open_coefficient_2_exp As BitFieldContainer
    
    Public open_coefficient_2_sig As BitFieldContainer
    
    Public open_coefficient_3_exp As BitFieldContainer
    
    Public open_coefficient_3_sig As BitFieldContainer
    
    Public open_coefficient_4_exp As BitFieldContainer
    
    Public open_coefficient_4_sig As BitFieldContainer
    
    Public open_coefficient_5_exp As BitFieldContainer
    
    Public open_coefficient_5_sig As BitFieldContainer
    
    Public open_filter_cutoff As BitFieldContainer
    
    Public rate_limit As BitFieldContainer
    
    ''' <summary>
    ''' The tgt_ fields follow a target-by-source pattern. The dpll0, dpll1, pps0, pps1 and tdc
    ''' targets each have closed_loop, dpll and open_loop source entries, while the closed_loop
    ''' target has only dpll and open_loop sources, giving seventeen entries in all.
    ''' </summary>
    Public tgt_closed_loop_src_dpll As BitFieldContainer
    
    Public tgt_closed_loop_src_open_loop As BitFieldContainer
    
    Public tgt_dpll0_src_closed_loop As BitFieldContainer
    
    Public tgt_dpll0_src_dpll As BitFieldContainer
    
    Public tgt_dpll0_src_open_loop As BitFieldContainer
    
    Public tgt_dpll1_src_closed_loop As BitFieldContainer
    
    Public tgt_dpll1_src_dpll As BitFieldContainer
    
    Public tgt_dpll1_src_open_loop As BitFieldContainer
    
    Public tgt_pps0_src_closed_loop As BitFieldContainer
    
    Public tgt_pps0_src_dpll As BitFieldContainer
    
    Public tgt_pps0_src_open_loop As BitFieldContainer
    
    Public tgt_pps1_src_closed_loop As BitFieldContainer
    
    Public tgt_pps1_src_dpll As BitFieldContainer
    
    Public tgt_pps1_src_open_loop As BitFieldContainer
    
    Public tgt_tdc_src_closed_loop As BitFieldContainer
    
    Public tgt_tdc_src_dpll As BitFieldContainer
    
    Public tgt_tdc_src_open_loop As BitFieldContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        Me.channel_error_src = New BitFieldContainer("channel_error_src", "ChannelErrorSrc", Me)
        Me._BitFields.Add(Me.channel_error_src.JsonName, Me.channel_error_src)
        Me.open_coefficient_0 = New BitFieldContainer("open_coefficient_0", "OpenCoefficient0", Me)
        Me._BitFields.Add(Me.open_coefficient_0.JsonName, Me.open_coefficient_0)
        Me.open_coefficient_1_exp = New BitFieldContainer("open_coefficient_1_exp", "OpenCoefficient1Exp", Me)
        Me._BitFields.Add(Me.open_coefficient_1_exp.JsonName, Me.open_coefficient_1_exp)
        Me.open_coefficient_1_sig = New BitFieldContainer("open_coefficient_1_sig", "OpenCoefficient1Sig", Me)
        Me._BitFields.Add(Me.open_coefficient_1_sig.JsonName, Me.open_coefficient_1_sig)
        Me.open_coefficient_2_exp = New BitFieldContainer("open_coefficient_2_exp", "OpenCoefficient2Exp", Me)
        Me._BitFields.Add(Me.open_coefficient_2_exp.JsonName, Me.open_coefficient_2_exp)
        Me.open_coefficient_2_sig = New BitFieldContainer("open_coefficient_2_sig", "OpenCoefficient2Sig", Me)
        Me._BitFields.Add(Me.open_coefficient_2_sig.JsonName, Me.open_coefficient_2_sig)
        Me.open_coefficient_3_exp = New BitFieldContainer("open_coefficient_3_exp", "OpenCoefficient3Exp", Me)
        Me._BitFields.Add(Me.open_coefficient_3_exp.JsonName, Me.open_coefficient_3_exp)
        Me.open_coefficient_3_sig = New BitFieldContainer("open_coefficient_3_sig", "OpenCoefficient3Sig", Me)
        Me._BitFields.Add(Me.open_coefficient_3_sig.JsonName, Me.open_coefficient_3_sig)
        Me.open_coefficient_4_exp = New BitFieldContainer("open_coefficient_4_exp", "OpenCoefficient4Exp", Me)
        Me._BitFields.Add(Me.open_coefficient_4_exp.JsonName, Me.open_coefficient_4_exp)
        Me.open_coefficient_4_sig = New BitFieldContainer("open_coefficient_4_sig", "OpenCoefficient4Sig", Me)
        Me._BitFields.Add(Me.open_coefficient_4_sig.JsonName, Me.open_coefficient_4_sig)
        Me.open_coefficient_5_exp = New BitFieldContainer("open_coefficient_5_exp", "OpenCoefficient5Exp", Me)
        Me._BitFields.Add(Me.open_coefficient_5_exp.JsonName, Me.open_coefficient_5_exp)
        Me.open_coefficient_5_sig = New BitFieldContainer("open_coefficient_5_sig", "OpenCoefficient5Sig", Me)
        Me._BitFields.Add(Me.open_coefficient_5_sig.JsonName, Me.open_coefficient_5_sig)
        Me.open_filter_cutoff = New BitFieldContainer("open_filter_cutoff", "OpenFilterCutoff", Me)
        Me._BitFields.Add(Me.open_filter_cutoff.JsonName, Me.open_filter_cutoff)
        Me.rate_limit = New BitFieldContainer("rate_limit", "RateLimit", Me)
        Me._BitFields.Add(Me.rate_limit.JsonName, Me.rate_limit)
        Me.tgt_closed_loop_src_dpll = New BitFieldContainer("tgt_closed_loop_src_dpll", "TgtClosedLoopSrcDpll", Me)
        Me._BitFields.Add(Me.tgt_closed_loop_src_dpll.JsonName, Me.tgt_closed_loop_src_dpll)
        Me.tgt_closed_loop_src_open_loop = New BitFieldContainer("tgt_closed_loop_src_open_loop", "TgtClosedLoopSrcOpenLoop", Me)
        Me._BitFields.Add(Me.tgt_closed_loop_src_open_loop.JsonName, Me.tgt_closed_loop_src_open_loop)
        Me.tgt_dpll0_src_closed_loop = New BitFieldContainer("tgt_dpll0_src_closed_loop", "TgtDpll0SrcClosedLoop", Me)
        Me._BitFields.Add(Me.tgt_dpll0_src_closed_loop.JsonName, Me.tgt_dpll0_src_closed_loop)
        Me.tgt_dpll0_src_dpll = New BitFieldContainer("tgt_dpll0_src_dpll", "TgtDpll0SrcDpll", Me)
        Me._BitFields.Add(Me.tgt_dpll0_src_dpll.JsonName, Me.tgt_dpll0_src_dpll)
        Me.tgt_dpll0_src_open_loop = New BitFieldContainer("tgt_dpll0_src_open_loop", "TgtDpll0SrcOpenLoop", Me)
        Me._BitFields.Add(Me.tgt_dpll0_src_open_loop.JsonName, Me.tgt_dpll0_src_open_loop)
        Me.tgt_dpll1_src_closed_loop = New BitFieldContainer("tgt_dpll1_src_closed_loop", "TgtDpll1SrcClosedLoop", Me)
        Me._BitFields.Add(Me.tgt_dpll1_src_closed_loop.JsonName, Me.tgt_dpll1_src_closed_loop)
        Me.tgt_dpll1_src_dpll = New BitFieldContainer("tgt_dpll1_src_dpll", "TgtDpll1SrcDpll", Me)
        Me._BitFields.Add(Me.tgt_dpll1_src_dpll.JsonName, Me.tgt_dpll1_src_dpll)
        Me.tgt_dpll1_src_open_loop = New BitFieldContainer("tgt_dpll1_src_open_loop", "TgtDpll1SrcOpenLoop", Me)
        Me._BitFields.Add(Me.tgt_dpll1_src_open_loop.JsonName, Me.tgt_dpll1_src_open_loop)
        Me.tgt_pps0_src_closed_loop = New BitFieldContainer("tgt_pps0_src_closed_loop", "TgtPps0SrcClosedLoop", Me)
        Me._BitFields.Add(Me.tgt_pps0_src_closed_loop.JsonName, Me.tgt_pps0_src_closed_loop)
        Me.tgt_pps0_src_dpll = New BitFieldContainer("tgt_pps0_src_dpll", "TgtPps0SrcDpll", Me)
        Me._BitFields.Add(Me.tgt_pps0_src_dpll.JsonName, Me.tgt_pps0_src_dpll)
        Me.tgt_pps0_src_open_loop = New BitFieldContainer("tgt_pps0_src_open_loop", "TgtPps0SrcOpenLoop", Me)
        Me._BitFields.Add(Me.tgt_pps0_src_open_loop.JsonName, Me.tgt_pps0_src_open_loop)
        Me.tgt_pps1_src_closed_loop = New BitFieldContainer("tgt_pps1_src_closed_loop", "TgtPps1SrcClosedLoop", Me)
        Me._BitFields.Add(Me.tgt_pps1_src_closed_loop.JsonName, Me.tgt_pps1_src_closed_loop)
        Me.tgt_pps1_src_dpll = New BitFieldContainer("tgt_pps1_src_dpll", "TgtPps1SrcDpll", Me)
        Me._BitFields.Add(Me.tgt_pps1_src_dpll.JsonName, Me.tgt_pps1_src_dpll)
        Me.tgt_pps1_src_open_loop = New BitFieldContainer("tgt_pps1_src_open_loop", "TgtPps1SrcOpenLoop", Me)
        Me._BitFields.Add(Me.tgt_pps1_src_open_loop.JsonName, Me.tgt_pps1_src_open_loop)
        Me.tgt_tdc_src_closed_loop = New BitFieldContainer("tgt_tdc_src_closed_loop", "TgtTdcSrcClosedLoop", Me)
        Me._BitFields.Add(Me.tgt_tdc_src_closed_loop.JsonName, Me.tgt_tdc_src_closed_loop)
        Me.tgt_tdc_src_dpll = New BitFieldContainer("tgt_tdc_src_dpll", "TgtTdcSrcDpll", Me)
        Me._BitFields.Add(Me.tgt_tdc_src_dpll.JsonName, Me.tgt_tdc_src_dpll)
        Me.tgt_tdc_src_open_loop = New BitFieldContainer("tgt_tdc_src_open_loop", "TgtTdcSrcOpenLoop", Me)
        Me._BitFields.Add(Me.tgt_tdc_src_open_loop.JsonName, Me.tgt_tdc_src_open_loop)
        Me.SyncExists
    End Sub
End Class

''' <summary>
''' Eleven bit fields plus one nested level, comp. comp is built after the bit fields, so its
''' subtree has finished its own SyncExists before this constructor's SyncExists runs.
''' </summary>
Public Class sysclkContainer
    Inherits hierarchyContainer
    
    Public doubler_enable As BitFieldContainer
    
    Public fb_div_ratio As BitFieldContainer
    
    Public input_div_ratio As BitFieldContainer
    
    Public mamp_enable As BitFieldContainer
    
    Public ref_freq As BitFieldContainer
    
    Public stability_timer As BitFieldContainer
    
    Public sysclk_calibrate_reg As BitFieldContainer
    
    Public sysclk_cal_busy As BitFieldContainer
    
    Public sysclk_stable As BitFieldContainer
    
    Public sysclk_status As BitFieldContainer
    
    Public sysclk_status_all As BitFieldContainer
    
    ''' <summary>
    ''' The only member of this class that is a nested container rather than a bit field; it is
    ''' registered in _Levels, not _BitFields.
    ''' </summary>
    Public comp As sysclk_compContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        Me.doubler_enable = New BitFieldContainer("doubler_enable", "DoublerEnable", Me)
        Me._BitFields.Add(Me.doubler_enable.JsonName, Me.doubler_enable)
        Me.fb_div_ratio = New BitFieldContainer("fb_div_ratio", "FbDivRatio", Me)
        Me._BitFields.Add(Me.fb_div_ratio.JsonName, Me.fb_div_ratio)
        Me.input_div_ratio = New BitFieldContainer("input_div_ratio", "InputDivRatio", Me)
        Me._BitFields.Add(Me.input_div_ratio.JsonName, Me.input_div_ratio)
        Me.mamp_enable = New BitFieldContainer("mamp_enable", "MampEnable", Me)
        Me._BitFields.Add(Me.mamp_enable.JsonName, Me.mamp_enable)
        Me.ref_freq = New BitFieldContainer("ref_freq", "RefFreq", Me)
        Me._BitFields.Add(Me.ref_freq.JsonName, Me.ref_freq)
        Me.stability_timer = New BitFieldContainer("stability_timer", "StabilityTimer", Me)
        Me._BitFields.Add(Me.stability_timer.JsonName, Me.stability_timer)
        ' From here the registered names drop the sysclk_ prefix, and sysclk_status is registered
        ' as locked/Locked, so its collection key is Locked rather than anything matching the
        ' member name.
        Me.sysclk_calibrate_reg = New BitFieldContainer("calibrate_reg", "CalibrateReg", Me)
        Me._BitFields.Add(Me.sysclk_calibrate_reg.JsonName, Me.sysclk_calibrate_reg)
        Me.sysclk_cal_busy = New BitFieldContainer("cal_busy", "CalBusy", Me)
        Me._BitFields.Add(Me.sysclk_cal_busy.JsonName, Me.sysclk_cal_busy)
        Me.sysclk_stable = New BitFieldContainer("stable", "Stable", Me)
        Me._BitFields.Add(Me.sysclk_stable.JsonName, Me.sysclk_stable)
        Me.sysclk_status = New BitFieldContainer("locked", "Locked", Me)
        Me._BitFields.Add(Me.sysclk_status.JsonName, Me.sysclk_status)
        Me.sysclk_status_all = New BitFieldContainer("status_all", "StatusAll", Me)
        Me._BitFields.Add(Me.sysclk_status_all.JsonName, Me.sysclk_status_all)
        ' Uses an empty index like the other single levels, and passes Me so the comp fields hang
        ' beneath this sysclk level.
        Me.comp = New sysclk_compContainer("comp", "Comp", "", Me)
        Me._Levels.Add(Me.comp.JsonName, Me.comp)
        Me.SyncExists
    End Sub
End Class

''' <summary>
''' Seven bit fields whose member names carry a _0 suffix that the registered names drop, so
''' timecode_0_frac is keyed TimecodeFrac. The key Timecode also appears in Dclk_SourceContainer,
''' but the two sit in different containers' collections.
''' </summary>
Public Class aux_tsContainer
    Inherits hierarchyContainer
    
    Public out_timebase_0 As BitFieldContainer
    
    Public use_tags_0 As BitFieldContainer
    
    Public low_res_0 As BitFieldContainer
    
    Public missed_0 As BitFieldContainer
    
    Public timecode_0 As BitFieldContainer
    
    Public timecode_0_frac As BitFieldContainer
    
    Public timecode_0_int As BitFieldContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        Me.out_timebase_0 = New BitFieldContainer("timebase", "Timebase", Me)
        Me._BitFields.Add(Me.out_timebase_0.JsonName, Me.out_timebase_0)
        Me.use_tags_0 = New BitFieldContainer("use_tags", "UseTags", Me)
        Me._BitFields.Add(Me.use_tags_0.JsonName, Me.use_tags_0)
        Me.low_res_0 = New BitFieldContainer("low_res", "LowRes", Me)
        Me._BitFields.Add(Me.low_res_0.JsonName, Me.low_res_0)
        Me.missed_0 = New BitFieldContainer("missed", "Missed", Me)
        Me._BitFields.Add(Me.missed_0.JsonName, Me.missed_0)
        ' timecode, timecode_frac and timecode_int are registered as three independent entries;
        ' this class does not combine the integer and fractional parts.
        Me.timecode_0 = New BitFieldContainer("timecode", "Timecode", Me)
        Me._BitFields.Add(Me.timecode_0.JsonName, Me.timecode_0)
        Me.timecode_0_frac = New BitFieldContainer("timecode_frac", "TimecodeFrac", Me)
        Me._BitFields.Add(Me.timecode_0_frac.JsonName, Me.timecode_0_frac)
        Me.timecode_0_int = New BitFieldContainer("timecode_int", "TimecodeInt", Me)
        Me._BitFields.Add(Me.timecode_0_int.JsonName, Me.timecode_0_int)
        Me.SyncExists
    End Sub
End Class

''' <summary>
''' Three bit fields; out_sel_0 is registered as reference/Reference, so its key matches neither the
''' member name nor the pattern of the other two.
''' </summary>
Public Class aux_tdcContainer
    Inherits hierarchyContainer
    
    Public aux_0_divide As BitFieldContainer
    
    Public aux_0_period As BitFieldContainer
    
    Public out_sel_0 As BitFieldContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        Me.aux_0_divide = New BitFieldContainer("divide", "Divide", Me)
        Me._BitFields.Add(Me.aux_0_divide.JsonName, Me.aux_0_divide)
        Me.aux_0_period = New BitFieldContainer("period", "Period", Me)
        Me._BitFields.Add(Me.aux_0_period.JsonName, Me.aux_0_period)
        ' Like the other two fields here, this one loses the _0 member suffix; aux_0_divide and
        ' aux_0_period also drop the aux_ prefix and are keyed Divide and Period.
        Me.out_sel_0 = New BitFieldContainer("reference", "Reference", Me)
        Me._BitFields.Add(Me.out_sel_0.JsonName, Me.out_sel_0)
        Me.SyncExists
    End Sub
End Class

''' <summary>
''' Two bit fields whose registered names match their member names, keyed AuxDpllLd and
''' AuxDpllRefFault, with no nested levels.
''' </summary>
Public Class statusContainer
    Inherits hierarchyContainer
    
    Public aux_dpll_ld As BitFieldContainer
    
    Public aux_dpll_ref_fault As BitFieldContainer
    
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, false)
        Me.aux_dpll_ld = New BitFieldContainer("aux_dpll_ld", "AuxDpllLd", Me)
        Me._BitFields.Add(Me.aux_dpll_ld.JsonName, Me.aux_dpll_ld)
        Me.aux_dpll_ref_fault = New BitFieldContainer("aux_dpll_ref_fault", "AuxDpllRefFault", Me)
        Me._BitFields.Add(Me.aux_dpll_ref_fault.JsonName, Me.aux_dpll_ref_fault)
        ' As in every constructor in this file, runs after both fields are added.
        Me.SyncExists
    End Sub
End Class
