Imports System.Reflection
Imports Clock.Components.ViewModels
Imports Xunit

''' <summary>
''' 001 block diagram: the frequencies its blocks show come from the managers (MainWindow hands each
''' level its manager). The containers are bound by hand to a small map, as in WizardTests.
''' </summary>
Public Class DiagramTests

    Private Shared ReadOnly Widths As New Dictionary(Of String, Integer) From {
        {"pd_reg", 1}, {"calibrate_reg", 1}, {"all_calibrate_reg", 1}, {"fbdiv_ratio", 8}, {"apll_ld", 1},
        {"ftw", 48}, {"inactive_profile_index", 3}, {"dpll0_active_profile", 6}, {"dpll_pld", 1}, {"dpll_fld", 1},
        {"dpll_freerun", 1}, {"dpll_holdover", 1}, {"dpll_switching", 1}, {"dpll_active", 1}, {"dpll_htw_status", 1},
        {"dpll_htw", 8}, {"fbdiv_sync_edge", 1}, {"divide", 8}, {"half_divide", 1}, {"dist_ctrl_drv_a_pd", 1},
        {"mod_step", 8}, {"mod_en_a", 1}, {"mod_counter_a", 8}}

    ''' <summary>Each field in 8-bit registers of its own, from address 0x100 on.</summary>
    Private Shared Function MapXml() As XElement
        Dim m = <module acronym="T"><module-data/></module>
        Dim addr = &H100
        For Each f In Widths
            m.Element("module-data").Add(
                <field acronym=<%= f.Key %> bitfieldType="HW" visibility="Public"><width><%= f.Value %></width>
                    <enum format="x" default="0"/><access mode="RW"/><UISettings uiFormat="RANGE" dataFormat="UNSIGNED"><toolTip/></UISettings></field>)
            For b = 0 To f.Value - 1 Step 8
                m.Element("module-data").Add(
                    <register acronym=<%= "r" & Hex(addr) %>><address><%= "0x" & Hex(addr) %></address><width>8</width>
                        <fieldPointer mappedToBitfield=<%= f.Key %>><width><%= Math.Min(8, f.Value - b) %></width>
                            <regStartOffset>0</regStartOffset><bitStartOffset><%= b %></bitStartOffset></fieldPointer></register>)
                addr += 1
            Next
        Next
        Return m
    End Function

    Private ReadOnly vm As New MapClockViewModel(MapXml(), "pd_reg")
    Private ReadOnly top As AD9546.Container = Blank(Of AD9546.Container)()

    ''' <summary>A node whose named bit-field members are bound to the map's fields of the same name.</summary>
    Private Function Node(Of T)(ParamArray names As String()) As T
        Dim n = Blank(Of T)()
        For Each name In names
            Dim c = Blank(Of AD9546.BitFieldContainer)()
            For Each f In New (String, Object)() {("_clkVm", vm), ("_bitfield", vm.GetBitField(name)), ("_exists", True), ("_apiname", name), ("_parent", top)}
                SetField(c, GetType(AD9546.BitFieldContainer), f.Item1, f.Item2)
            Next
            SetField(n, GetType(T), name, c)
        Next
        Return n
    End Function

    Private Sub Data(name As String, value As ULong)
        vm.GetBitField(name).Data = DortaTor.Common.BitVector.Parse(Hex(value), 16, Widths(name))
    End Sub

    <Fact>
    Public Sub AChannelsOutputFrequencyFollowsTheDpllNcoTheApllVcoAndTheOutputDivider()
        SetField(top, GetType(AD9546.hierarchyContainer), "_isTop", True)
        Dim divider = Node(Of AD9546.channel_distribution_dividerContainer)("divide", "half_divide", "dist_ctrl_drv_a_pd")
        Dim ch = Node(Of AD9546.channelContainer)("pd_reg", "calibrate_reg")
        ch.dpll = Node(Of AD9546.channel_dpllContainer)("ftw", "inactive_profile_index", "dpll0_active_profile")
        ch.apll = Node(Of AD9546.channel_apllContainer)("fbdiv_ratio")
        ch.status = Node(Of AD9546.channel_statusContainer)("apll_ld", "dpll_pld", "dpll_fld", "dpll_freerun", "dpll_holdover",
                                                          "dpll_switching", "dpll_active", "dpll_htw_status", "dpll_htw")
        ch.distribution = Node(Of AD9546.channel_distributionContainer)("fbdiv_sync_edge", "mod_step", "mod_en_a", "mod_counter_a")
        ch._profile = {}
        Dim noDriver = Blank(Of AD9546.channel_distribution_dividerContainer)()
        noDriver.dist_ctrl_drv_a_pd = Blank(Of AD9546.BitFieldContainer)()
        ch.distribution._divider = {noDriver, noDriver, noDriver, noDriver, noDriver, noDriver}
        Dim chip = Node(Of AD9546.Container)("all_calibrate_reg")
        Dim mgr As New AD9546.ChannelManager(ch, chip)

        ' The output's manager as its constructor builds it, less the frequency limits it reads from
        ' the main window (WPF); ChannelManager adds it where the driver exists.
        Dim out = Blank(Of AD9546.DistributionChannelManager)()
        GetType(AD9546.BaseManager).GetConstructor(Type.EmptyTypes).Invoke(out, Nothing)
        SetField(out, GetType(AD9546.DistributionChannelManager), "channelRef", ch)
        SetField(out, GetType(AD9546.DistributionChannelManager), "divRef", divider)
        For Each f In New (String, Object)() {("_HasModulator", True), ("genRef", ch.distribution), ("modEn", ch.distribution.mod_en_a), ("modCount", ch.distribution.mod_counter_a)}
            SetField(out, GetType(AD9546.DistributionChannelManager), f.Item1, f.Item2)
        Next
        For Each setup In {"ConfigureEventDictionary", "InitializeEvents"}
            GetType(AD9546.DistributionChannelManager).GetMethod(setup, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(out, Nothing)
        Next
        mgr.DistChannels.Add(out)

        ' Two DPLL profiles; the one-hot active-profile register marks the second.
        Dim profiles = {Blank(Of AD9546.DpllProfileManager)(), Blank(Of AD9546.DpllProfileManager)()}
        mgr.Dpll.Profiles.AddRange(profiles)
        Data("dpll0_active_profile", 2)
        ' DPLL divide 2^48 / FTW = 16, APLL feedback divide 20, output divide 12.5, modulator
        ' deviation 20 (not below the divide, so an error).
        Data("mod_step", 20)
        Data("ftw", 1UL << 44)
        Data("fbdiv_ratio", 20)
        Data("divide", 12)
        Data("half_divide", 1)
        mgr.SyncValues()
        out.SyncValues()
        mgr.Dpll.UserFreq = 2400   ' the system clock VCO, in MHz (ChipManager.SystemClockVcoChanged)

        Assert.Equal(150.0, mgr.Apll.PfdFrequency)
        Assert.Equal(3000.0, mgr.Apll.VcoFrequency)
        Assert.Equal(120.0, out.OutputFrequency)   ' 3000 / 2 / 12.5
        Assert.True(out.ModulatorDeviationError)

        ' A later read of the unchanged active profile (no forced refresh) keeps the mark.
        GetType(AD9546.DpllManager).GetMethod("ActiveProfileBitfield", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(mgr.Dpll, {Nothing})
        Assert.Equal({False, True}, profiles.Select(Function(p) p.isActive).ToArray())

        ' Divide text that does not parse leaves the divides as they are.
        mgr.Apll.MDivide = "x"
        out.Divide = "x"
        Assert.Equal(20, CInt(vm.GetBitField("fbdiv_ratio").Data))
        Assert.Equal(12, CInt(vm.GetBitField("divide").Data))
    End Sub
End Class
