' Main window of a clock-chip evaluation program. The constructor picks derivative feature flags
' and a per-product data folder, and it fills frequency and divider limits. It then binds the
' blocks of the on-screen diagram (system clock, reference inputs, DPLL profiles, analog PLLs,
' output distribution) to their ChipManager counterparts, to the unique names of the bitfields
' that power, divide or select them, and to the nets they share with neighbouring blocks. Only
' after that wiring are chip events enabled, values synced and saved user inputs reloaded. Menu
' and button handlers load and save JSON configurations and .stp setup files through
' DevCommWrapper and the Container bitfield API, optionally followed by calibrate and sync pulses.
' Register-update events from the ViewModelEvent, and device resets, drive the free-run,
' DPLL-state and SPI-mode displays through a name list built by linkBitfields.
Imports System.IO
Imports System.Text
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports AD9546.Components
Imports Microsoft.Win32
Imports AD9546.AD9546
Imports System.Windows.Media.Animation
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DortaTor.Memory
Imports DortaTor.Memory.Binding
Imports System.Windows.Markup
Imports Clock.Components
Imports Clock.Components.ViewModels
Imports System.Windows.Threading
Imports Clock.Components.Behaviors
Public Class MainWindow

    ''' <summary>
    ''' Clock view model taken from DevCommWrapper. It is the window's DataContext, the source of
    ''' BitField objects in linkBitfields, and the Controller that performs IO updates after loads
    ''' and calibrations.
    ''' </summary>
    Private ClkViewModel As ClockViewModel


    ''' <summary>
    ''' Shared limit set filled by ConfigureFreqLimits. The constructor reads it to derive the R and
    ''' N divider maximums, and it is handed to top_level.SetFrequencyLimits once all blocks are
    ''' wired.
    ''' </summary>
    Public Shared FreqLimits As New FreqLim


    ''' <summary>
    ''' Set by the history check box handlers before they recompute the Channel 0 SDM divide. It is
    ''' shared so that other code can read the current choice.
    ''' </summary>
    Public Shared _useHistory As Boolean = False
    Public Shared NewSetupFileLoaded As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so that _ViewModelEventManager_Register_Updated receives its
    ''' Register_Updated events.
    ''' </summary>
    Protected WithEvents _ViewModelEventManager As ViewModelEvent
    ''' <summary>
    ''' Flattened list of watched bitfield names written by linkBitfields. It filters
    ''' register-update events and is replayed in full by _AfterReset.
    ''' </summary>
    Dim linkedBitfieldNames() As String = {}
    Private _enableBindings As Boolean = False

    ''' <summary>
    ''' Holds 0 or 1, converted from DevCommWrapper.Key, and indexes the lock button's text and
    ''' brush arrays in tlockENGFormat.
    ''' </summary>
    Protected _lockState As UInt16
    ''' <summary>
    ''' Per-derivative folder assigned in SetDerivativeOptions. It holds the user-input and wizard
    ''' JSON files, so it must be set before the constructor checks or creates it.
    ''' </summary>
    Public Shared localFileDir As String
    Dim configExt As String = "json"
    Dim wizConfigLocalName As String = "wizard_inputs"
    Dim configLoadLogName As String = "ConfigurationLoad"
    Dim configLoadLogExt As String = "log"
    Dim userInputLocalName As String = "UserInputs"
    ''' <summary>
    ''' WithEvents slots for the three child windows. _openChildWin stores each newly created window
    ''' here so that the matching Closed handler below can clear the behaviour's ChildWindow.
    ''' </summary>
    Protected WithEvents _dpll_win As New Window
    Protected WithEvents _apll_win As New Window
    Protected WithEvents _dist_win As New Window
    ''' <summary>
    ''' Index order is 0 analog PLL, 1 distribution, 2 DPLL. The same order is used by
    ''' _openChildWin, by initialize_components and by the three Closed handlers.
    ''' </summary>
    Protected _container_win() As Window = {_apll_win, _dist_win, _dpll_win}
    Protected _dpll_behavior As New ShowChildWindowBehavior
    Protected _apll_behavior As New ShowChildWindowBehavior
    Protected _dist_behavior As New ShowChildWindowBehavior
    ''' <summary>
    ''' Behaviour array in the same 0/1/2 order. Entries 0 and 1 are replaced by the first behaviour
    ''' attached to the APLL and distribution buttons when those are clicked. Entry 2 keeps the
    ''' instance created here.
    ''' </summary>
    Protected _container_bhvr() As ShowChildWindowBehavior = {_apll_behavior, _dist_behavior, _dpll_behavior}


    'GLOBAL MIN AND MAX NUMBERS USED FOR BOUNDING CALCULATIONS AND FREQUENCY LIMITING
    'DIVIDE LIMITS
    Public div_min_r As Double
    ''' <summary>
    ''' Divider bounds computed in the constructor and copied onto the diagram blocks by
    ''' Set_divide_limits.
    ''' </summary>
    Public div_min_n As Double
    Public div_min_n_frac As Double
    Public div_min_n_mod As Double
    Public div_min_n_total As Double
    Public div_min_sdm_int As Double
    Public div_min_sdm_frac As Double
    Public div_min_dds_mod As Double
    Public div_min_dds_total As Double
    Public div_min_dds_ftw As Double
    Public div_min_m As Double
    Public div_min_p As Double
    Public div_min_q As Double
    Public div_min_j1 As Double
    Public div_min_k As Double
    Public div_max_r As Double
    Public div_max_n As Double
    Public div_max_n_frac As Double
    Public div_max_n_mod As Double
    Public div_max_n_total As Double
    Public div_max_sdm_int As Double
    Public div_max_sdm_frac As Double
    Public div_max_dds_mod As Double
    Public div_max_dds_total As Double
    Public div_max_dds_ftw As Double
    Public div_max_m As Double
    Public div_max_p As Double
    Public div_max_q As Double
    Public div_max_j1 As Double
    Public div_max_k As Double

    'BW LIMITS
    Protected bw_min_dpll As Double
    ''' <summary>
    ''' DPLL loop-bandwidth bounds in Hz (100 µHz to 1.85 kHz), applied to each Channel 0 profile
    ''' loop filter.
    ''' </summary>
    Protected bw_max_dpll As Double


    'SYSTEM CLOCK
    Public sxtal As Boolean

    'DPLL
    Public sdm_i(3) As Double
    ''' <summary>
    ''' Arrays declared with upper bound 3 hold four entries, indexes 0 to 3.
    ''' </summary>
    Public sdm_f(3) As Double
    Public dfba_i(3) As Double
    Public dfba_f(3) As Double
    Public dfba_m(3) As Double
    Public dfbb_i(3) As Double
    Public dfbb_f(3) As Double
    Public dfbb_m(3) As Double
    Public dfbc_i(3) As Double
    Public dfbc_f(3) As Double
    Public dfbc_m(3) As Double
    Public dfbd_i(3) As Double
    Public dfbd_f(3) As Double
    Public dfbd_m(3) As Double
    Public m(3) As Double
    Public p(3) As Double
    Public qa(3) As Double
    Public qb(3) As Double
    Public dbwa(3) As Double
    Public dbwb(3) As Double
    Public dbwc(3) As Double
    Public dbwd(3) As Double

    'Frequencies
    Public fapfd(3) As Double 'Hz
    ''' <summary>
    ''' Frequencies in Hz, again four entries each, indexes 0 to 3.
    ''' </summary>
    Public fvco(3) As Double 'Hz
    Public fouta(3) As Double 'Hz measured
    Public foutb(3) As Double 'Hz measured

    ''' <summary>
    ''' Pin-number labels, one per index 0 to 3. The p and n arrays pair up by index.
    ''' </summary>
    Private _outa_pin_p() As String = {"16", "39", "52", "3"}
    Private _outa_pin_n() As String = {"15", "40", "51", "4"}
    Private _outb_pin_p() As String = {"20", "35", "55", "72"}
    Private _outb_pin_n() As String = {"19", "36", "54", "1"}

    'PARA OBJECTS
    Private elink_vco_min() As basePara = {}
    Private elink_vco_max() As basePara = {}

    Public frefa As Double = 0
    Public frefb As Double = 0
    Public frefc As Double = 0
    Public frefd As Double = 0
    Public fsysin As Double = 0
    Public count As Int16 = 0


    ''' <summary>
    ''' _index is appended to the child-window context parameters, for example "win_apll" followed
    ''' by the index. _auto_close decides whether _openWin may create a child window and whether
    ''' initialize_components reopens the open ones.
    ''' </summary>
    Public _index As Short = 0
    Public _auto_close As Boolean = False
    ''' <summary>
    ''' Shared reference to the one constructed window. It is assigned in the constructor and used
    ''' by the shared _AfterReset handler and by spi_check.
    ''' </summary>
    Public Shared mw As MainWindow
    'DEVICE COMM CLASS
    Public Shared WithEvents dcw As DevCommWrapper

    ''' <summary>
    ''' Bitfield unique-name groups filled in the constructor. associateBitfields links them, and
    ''' bitfield_changed_operations checks incoming names against them.
    ''' </summary>
    Private _freerunbfs() As String
    Private _dpllstatebfs() As String
    Private _revbfs() As String
    Private _sysclk_bfs() As String
    Private _spibfs() As String

    ''' <summary>
    ''' One-shot timer. MainWindow_ContentRendered starts it with a 6-second interval, and
    ''' dispatcherTimer_Tick stops it after the first tick.
    ''' </summary>
    Private dt As New System.Windows.Threading.DispatcherTimer
    Private fio As New FileIO
    Public _wiz As frmWizardUpdated
    Protected _playground As New BackusPlayground
    ''' <summary>
    ''' Cleared in MainWindow_Closing, so it reads False once closing has begun.
    ''' </summary>
    Public _open As Boolean = True


    ' New API
    Public apiBase As Container
    Public chipMgmt As ChipManager

    ''' <summary>
    ''' Cursor position saved by the constructor before it hides the cursor. MainWindow_Activated
    ''' puts it back.
    ''' </summary>
    Private OldCurPos As System.Drawing.Point

    ''' <summary>
    ''' Construction order matters: derivative options, then the data folder, limits, UI components,
    ''' chip API, block wiring, event enabling and finally user-input loading. Each step reads state
    ''' that the earlier steps set.
    ''' </summary>
    Sub New()

        ' Invariant culture makes number formatting and parsing on this thread use '.' as the
        ' decimal separator whatever the OS locale. This affects the JSON values and conversions
        ' below.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture

        ' Must run first. It sets Globals.PRODUCT_NAME, the feature flags, Globals.MinFrequency
        ' and localFileDir, all of which are read further down.
        Call SetDerivativeOptions("ad9546")

        ' Seeding happens only when the folder is missing. If the folder exists but a file inside
        ' it was deleted, nothing is copied back.
        If (Not Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(localFileDir)) Then
            Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(localFileDir)
            Dim fileList() As String = {wizConfigLocalName + ".json", userInputLocalName + ".json"}
            For Each filename In fileList
                Dim sourceFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, filename)
                Dim destFile = Path.Combine(localFileDir, filename)
                ' An existing destination file is left untouched. The copy overwrites only in the
                ' sense that the overwrite flag is passed to a file already known to be absent.
                If (Not Microsoft.VisualBasic.FileIO.FileSystem.FileExists(destFile)) Then Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(sourceFile, destFile, True)
            Next
        End If

        ' Must precede the divider maximums below, which divide FreqLimits.max values by
        ' FreqLimits.min.dpll.dpd.
        Call ConfigureFreqLimits()
        ' mw is assigned before dcw is created, so the shared AfterReset handler has a window to
        ' act on as soon as the wrapper can raise events.
        mw = Me
        dcw = New DevCommWrapper
        InitializeComponent()

        FreqLimitsTitle.Content = Globals.PRODUCT_NAME & " Frequency Limits"

        ClkViewModel = DevCommWrapper.GetClockViewModel()
        Me.DataContext = ClkViewModel

        PeripheralStatus.DataContext = DevCommWrapper.GetPeripheralManagerViewModel()

        _ViewModelEventManager = New ViewModelEvent(ClkViewModel)
        mnuEnableAutoIOU.IsChecked = My.Settings.autoupdate
        mnuSaveAdvSetup.IsChecked = My.Settings._dtldinfo
        DevCommWrapper.SetPollingEnabled(Not mnuEnablePolling.IsChecked)
        ' The second call wins, so polling ends matching the menu item's checked state.
        DevCommWrapper.SetPollingEnabled(mnuEnablePolling.IsChecked)
        ' Root of the bitfield API. The blocks below refer to bitfields through this object's
        ' UniqueName values, and chipMgmt wraps it.
        Me.apiBase = New Container("", "", "", Nothing)

        chipMgmt = New ChipManager(apiBase)

        ' Index 0 is the DPLL free-run control bit and index 1 is the free-run status bit.
        ' bitfield_to_freerun ORs the two.
        _freerunbfs = {apiBase.channel(0).dpll.dpll_freerun_reg.UniqueName, apiBase.channel(0).status.dpll_freerun.UniqueName}
        _dpllstatebfs = {}
        _revbfs = {apiBase.serial_port.id_part.UniqueName}
        _sysclk_bfs = {apiBase.sysclk.mamp_enable.UniqueName}
        _spibfs = {apiBase.serial_port.spi_4wire.UniqueName}

        ' _enableBindings is only ever False in this class. None of the initializeBFStates calls
        ' it guards run, and linkedBitfieldNames stays empty.
        If _enableBindings Then
            Call initializeBFStates()
        End If


        elink_vco_min = {min_vco0}
        elink_vco_max = {max_vco0}

        ' Check for the existence of "EngMode.txt" saved into Desktop folder.
        ' If it exists, Make Label "EngMode " visbile and lock button usable.
        ' Default Manner is to make Label "EngMode" & button "tlockENG" invisbile.

        Dim desktopDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Dim engModeOnDesktop As Boolean = My.Computer.FileSystem.FileExists(Path.Combine(desktopDir, "EngMode.txt"))

        Dim exeDir As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim engModeBesideExe As Boolean = My.Computer.FileSystem.FileExists(Path.Combine(exeDir, "EngMode.txt"))

        ' Runs before the visibility choice, so the lock button text and colour already match
        ' DevCommWrapper.Key even while the button is hidden.
        Call tlockENGFormat()

        If (engModeOnDesktop Or engModeBesideExe) Then
            EngMode.Visibility = System.Windows.Visibility.Visible
            tlockENG.Visibility = System.Windows.Visibility.Visible
            btn_engineering_mode.Visibility = System.Windows.Visibility.Visible
        Else
            EngMode.Visibility = System.Windows.Visibility.Hidden
            tlockENG.Visibility = System.Windows.Visibility.Hidden
            btn_engineering_mode.Visibility = System.Windows.Visibility.Collapsed
        End If

        'DIVIDER MIN AND MAX
        div_min_r = 1

        div_min_n = 1
        div_min_n_mod = 1
        ' With the modulus minimum of 1, the fraction minimum is 0, so the smallest total N is 1 +
        ' 0/1 = 1.
        div_min_n_frac = div_min_n_mod - 1
        div_min_n_total = div_min_n + (div_min_n_frac / div_min_n_mod)

        div_min_m = 1
        div_min_p = 2
        div_min_q = 1
        div_min_k = 4
        div_min_j1 = 1
        'descriptive limits
        bw_min_dpll = 100 * 10 ^ -6 'Hz

        ' Both limits are in the same default unit, so the ratio has no unit. It is rounded up to
        ' a whole divider count.
        div_max_r = Math.Ceiling(FreqLimits.max.inputs.ref_diff / FreqLimits.min.dpll.dpd)

        div_max_n = Math.Ceiling(FreqLimits.max.dpll.ndiv / FreqLimits.min.dpll.dpd)
        ' The 24-bit modulus ceiling is 16777215, so the fraction ceiling is 16777214. The maximum
        ' total N is therefore the integer maximum plus 16777214/16777215, just below the next
        ' integer.
        div_max_n_mod = (2 ^ 24) - 1
        div_max_n_frac = div_max_n_mod - 1

        ' equal to (N + FRAC/MOD)
        div_max_n_total = div_max_n + (div_max_n_frac / div_max_n_mod)
        ' M ceiling is 255 (8 bits) and Q ceiling is 1024.
        div_max_m = 2 ^ 8 - 1
        div_max_p = 2
        div_max_q = 2 ^ 10

        'DDS values
        div_min_sdm_int = 7
        div_max_sdm_int = 13

        div_min_sdm_frac = 0.05
        div_max_sdm_frac = 0.95

        div_max_dds_mod = 2 ^ 48
        ' The minimum modulus equals the maximum, so the DDS modulus is fixed at 2^48 =
        ' 281474976710656.
        div_min_dds_mod = div_max_dds_mod

        'DDS_min FTW = MOD/(INT + FRAC) | FRAC=0.95, INT=13
        div_min_dds_ftw = div_max_dds_mod / (div_max_sdm_int + div_max_sdm_frac)

        'DDS_max FTW = MOD/(INT + FRAC) | FRAC=0.05, INT=7
        div_max_dds_ftw = div_max_dds_mod / (div_min_sdm_int + div_min_sdm_frac)

        ' These reduce to the ratio bounds themselves: 2^48 / (2^48 / 13.95) = 13.95 for the
        ' maximum and 7.05 for the minimum.
        div_max_dds_total = div_max_dds_mod / div_min_dds_ftw
        div_min_dds_total = div_max_dds_mod / div_max_dds_ftw

        ' K ceiling 255 and J1 ceiling 8. The DPLL bandwidth ceiling is 1.85e3 = 1850 Hz.
        div_max_k = 2 ^ 8 - 1
        div_max_j1 = 2 ^ 3
        bw_max_dpll = 1.85 * 10 ^ 3 'Hz

        ' Runs only after every div_* and bw_* field above has been assigned, because it copies
        ' them onto the blocks.
        Call Set_divide_limits()

        ' Channels 0 and 1 are wired in the loop below, so this bound must match the two-element
        ' allChanels array.
        Dim channel_max As UInt16 = 2

        ' SetManager attaches each display block to its ChipManager sub-object, which the block
        ' then uses for values and events.
        top_level.SetManager(chipMgmt)
        top_level.sysclk.SetManager(chipMgmt.SystemClock)
        top_level.input_sources.SetManager(chipMgmt.InputSources)
        Dim pindesc() As String = {"0", "1", "2", "3"}
        ' One row per reference index 0 to 3, each holding the positive and negative pin labels
        ' passed to updatePinLabels.
        Dim pinname(,) As String = {{"46", "47"}, {"cc", "46"}, {"39", "38"}, {"dd", "39"}}
        Dim refDisplays() As block_display_in_ref = {refa, refb, refc, refd}
        ' Binds the four reference displays to Channel 0 profile 0's source references by
        ' position. Profile 0 must expose at least four of them.
        For c As UInt16 = 0 To pindesc.GetLength(0) - 1
            refDisplays(c).SetFrequencyBinding(top_level.Ch0.dpll.profile0._source_refs(c).input.carrier)
        Next
        ch0_ld._powerbf = {apiBase.channel(0).pll0_locked.UniqueName}
        ch1_ld._powerbf = {apiBase.channel(1).pll0_locked.UniqueName}
        If _enableBindings Then
            ch0_ld.initializeBFStates(False)
            ch1_ld.initializeBFStates(False)
        End If


        Dim allChanels() As level_channel = {top_level.Ch0, top_level.Ch1}

        For chancount As UInt16 = 0 To channel_max - 1
            allChanels(chancount).SetManager(chipMgmt.Channels(chancount))
            ' Both channels' SDM input net and system-input net are registered with the
            ' system-clock oscillator, so a change there reaches each channel.
            Call top_level.sysclk.osc._linkedcnets.Add(allChanels(chancount).dpll.sdm.net_io(0))
            Call top_level.sysclk.osc._linkedgnets.Add(allChanels(chancount).dpll.net_sysin)

            allChanels(chancount).dpll._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            ' Channel 0 drives distribution block dist0 with outputs a, b and c. Channel 1 drives
            ' dist1 with only a and b, so the two net lists differ. The same split recurs for the
            ' APLL P divider below.
            If chancount = 0 Then
                allChanels(chancount).dpll._linkedcnets = New Collections.Generic.List(Of Object)(
                    {
                        allChanels(chancount).dpll.sdm.net_io(0),
                        allChanels(chancount).dpll.profile0.net_io(0),
                        allChanels(chancount).dpll.mux.net_io(0),
                        allChanels(chancount).dpll.control.net_io(0),
                        allChanels(chancount).dist0.outa.buffer0.net_io(0),
                        allChanels(chancount).dist0.outb.buffer0.net_io(0),
                        allChanels(chancount).dist0.outc.buffer0.net_io(0),
                        allChanels(chancount).dist0.outa.qa.net_io(0),
                        allChanels(chancount).dist0.outb.qa.net_io(0),
                        allChanels(chancount).dist0.outc.qa.net_io(0),
                        allChanels(chancount).apll.net_io(0),
                        allChanels(chancount).apll.pfd.net_io(0),
                        allChanels(chancount).apll.m.net_io(0),
                        allChanels(chancount).apll.lf.net_io(0),
                        allChanels(chancount).apll.osc.net_io(0),
                        allChanels(chancount).apll.control.net_io(0),
                        allChanels(chancount).apll.p.net_io(0)
                    }
                    )
            Else
                allChanels(chancount).dpll._linkedcnets = New Collections.Generic.List(Of Object)(
                    {
                        allChanels(chancount).dpll.sdm.net_io(0),
                        allChanels(chancount).dpll.profile0.net_io(0),
                        allChanels(chancount).dpll.mux.net_io(0),
                        allChanels(chancount).dpll.control.net_io(0),
                        allChanels(chancount).dist1.outa.buffer0.net_io(0),
                        allChanels(chancount).dist1.outb.buffer0.net_io(0),
                        allChanels(chancount).dist1.outa.qa.net_io(0),
                        allChanels(chancount).dist1.outb.qa.net_io(0),
                        allChanels(chancount).apll.net_io(0),
                        allChanels(chancount).apll.pfd.net_io(0),
                        allChanels(chancount).apll.m.net_io(0),
                        allChanels(chancount).apll.lf.net_io(0),
                        allChanels(chancount).apll.osc.net_io(0),
                        allChanels(chancount).apll.control.net_io(0),
                        allChanels(chancount).apll.p.net_io(0)
                    }
                    )
            End If

            ' Each DPLL profile is bound by its Index to the same-numbered profile manager, and
            ' profileCP is the matching bitfield group.
            For Each profilelevel In allChanels(chancount).dpll.profiles
                Dim profileCP = apiBase.channel(chancount).profile(profilelevel.Index)
                profilelevel.SetManager(chipMgmt.Channels(chancount).Dpll.Profiles(profilelevel.Index))
                For Each source_ref In profilelevel._source_refs
                    Dim refIndex As UInt16 = source_ref.Index
                    source_ref.SetManager(chipMgmt.InputSources.Refs(refIndex))
                    ' refIndex selects a row of pinname, so it must stay within 0 to 3.
                    source_ref.source.updatePinLabels(pinname(refIndex, 0), pinname(refIndex, 1))

                    source_ref._powerbf = {apiBase.all_pd_reg.UniqueName}
                    If _enableBindings Then
                        source_ref.initializeBFStates(False)
                    End If

                Next

                For Each source_ext_feedback_cas In profilelevel._ext_feedback_refs
                    Dim refIndex As UInt16 = source_ext_feedback_cas.Index
                    source_ext_feedback_cas.SetManager(chipMgmt.InputSources.Refs(refIndex))
                    source_ext_feedback_cas.source.updatePinLabels(pinname(refIndex, 0), pinname(refIndex, 1))

                Next

                For Each source_auxref In profilelevel._source_auxrefs
                    Dim refIndex = source_auxref.source.AuxRefIndex
                    ' Auxiliary references at or above Globals.NumAuxRefs get no manager or power
                    ' bitfield. A derivative with 0 auxiliary references skips them all.
                    If refIndex < Globals.NumAuxRefs Then
                        source_auxref.SetManager(chipMgmt.InputSources.AuxRefs(refIndex))
                        source_auxref.source._powerbf = {apiBase.all_pd_reg.UniqueName}
                        source_auxref._powerbf = {apiBase.all_pd_reg.UniqueName}
                    End If
                    If _enableBindings Then
                        source_auxref.initializeBFStates(False)
                    End If

                Next

                For Each source_ext_feedback_auxref In profilelevel._ext_feedback_auxrefs
                    Dim refIndex = source_ext_feedback_auxref.source.AuxRefIndex
                    If refIndex < Globals.NumAuxRefs Then
                        source_ext_feedback_auxref.SetManager(chipMgmt.InputSources.AuxRefs(refIndex))

                        source_ext_feedback_auxref.source._powerbf = {apiBase.all_pd_reg.UniqueName}
                        source_ext_feedback_auxref._powerbf = {apiBase.all_pd_reg.UniqueName}
                    End If
                Next


                ' Auxiliary NCO and IUTS sources are wired only on derivatives whose Globals flags
                ' enable them.
                If Globals.HasAuxNcos Then
                    For Each source_aux_nco In profilelevel._source_auxncos
                        Dim auxNcoIndex = source_aux_nco.AuxNcoIndex
                        source_aux_nco.SetManager(chipMgmt.InputSources.AuxNcos(auxNcoIndex))

                    Next
                End If

                If (Globals.HasDigitizedClocking) Then
                    For Each source_iuts In profilelevel._source_iuts
                        Dim iutsIndex As UInt16 = source_iuts.IutsIndex
                        source_iuts.SetManager(chipMgmt.InputSources.Iuts(iutsIndex))
                        source_iuts._powerbf = {apiBase.all_pd_reg.UniqueName}
                        If _enableBindings Then
                            source_iuts.initializeBFStates(False)
                        End If
                    Next
                End If

                ' Maps channel 0 to 1 and 1 to 0, so each channel's cascade inputs are tied to the
                ' other channel's DPLL.
                Dim otherIndex As UInt16 = (chancount + 1) Mod 2


                ' For each profile on the other channel, that profile's mode mux and
                ' internal-feedback tag mux gain the matching CascadeIn net of the current
                ' profile. These lists grow once per profile pairing.
                For Each linkprofile In allChanels(otherIndex).dpll.profiles
                    linkprofile.mux_mode._linkedcnets.Add(profilelevel.CascadeIn.profiles(linkprofile.Index).divide.net_io(0))
                    linkprofile.mux_tag_source_int_fb._linkedcnets.Add(profilelevel.CascadeIn.mux_tag_inactive_profile.net_io(linkprofile.Index))
                Next

                For Each source_ext_feedback_ch In profilelevel._source_cascade
                    source_ext_feedback_ch.SetManager(chipMgmt.Channels(otherIndex).Dpll)
                Next

                'DISPLAY BLOCK OPTIONS
                profilelevel.n._powerbf = {profileCP.ext_zd.UniqueName}
                profilelevel.n._modebf = {profileCP.loop_mode.UniqueName}
                profilelevel.n.nEntry._powerbf = {profileCP.enable.UniqueName}
                profilelevel.n.nEntry._dividebfs = {profileCP.buildout_n.UniqueName}
                profilelevel.n.fEntry._powerbf = {profileCP.enable.UniqueName}
                profilelevel.n.fEntry._dividebfs = {profileCP.buildout_frac.UniqueName}
                profilelevel.n.mEntry._powerbf = {profileCP.enable.UniqueName}
                profilelevel.n.mEntry._dividebfs = {profileCP.buildout_mod.UniqueName}
                profilelevel.n.nzdEntry._powerbf = {profileCP.enable.UniqueName}
                profilelevel.n.nzdEntry._dividebfs = {profileCP.zero_delay_n.UniqueName}
                profilelevel.n._dividebfs = {profileCP.buildout_n.UniqueName, profileCP.buildout_frac.UniqueName, profileCP.buildout_mod.UniqueName, profileCP.zero_delay_n.UniqueName}

                profilelevel.lf._powerbf = {profileCP.enable.UniqueName}
                profilelevel.lf._bwbfs = {profileCP.bandwidth.UniqueName}

                profilelevel.mux_source._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_source._selectionbf = {profileCP.source_path.UniqueName}
                profilelevel.mux_tag_source._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_tag_source._selectionbf = {profileCP.source_path.UniqueName}
                profilelevel.FeedbackMux._powerbf = {profileCP.enable.UniqueName}
                profilelevel.FeedbackMux._selectionbf = {profileCP.int_zd_driver_path.UniqueName}
                profilelevel.mux_tag_source_int_fb._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_tag_source_int_fb._selectionbf = {profileCP.int_zd_driver_path.UniqueName}
                profilelevel.mux_source_ext_fb._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_source_ext_fb._selectionbf = {profileCP.zero_delay_path_external.UniqueName}

                profilelevel.mux_tag_source_ext_fb._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_tag_source_ext_fb._selectionbf = {profileCP.zero_delay_path_external.UniqueName}


                ' mux_zd_type, mux_mode and mux_tag_mode all select on loop_mode. mux_mode is
                ' powered by ext_zd and the other two by enable.
                profilelevel.mux_zd_type._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_zd_type._selectionbf = {profileCP.loop_mode.UniqueName}
                profilelevel.mux_mode._powerbf = {profileCP.ext_zd.UniqueName}
                profilelevel.mux_mode._selectionbf = {profileCP.loop_mode.UniqueName}
                profilelevel.mux_tag_mode._powerbf = {profileCP.enable.UniqueName}
                profilelevel.mux_tag_mode._selectionbf = {profileCP.loop_mode.UniqueName}

                profilelevel._powerbf = {profileCP.enable.UniqueName}


                If _enableBindings Then
                    profilelevel.mux_source.initializeBFStates(False)
                    profilelevel.FeedbackMux.initializeBFStates(False)
                    profilelevel.mux_source_ext_fb.initializeBFStates(False)
                    profilelevel.mux_zd_type.initializeBFStates(False)
                    profilelevel.mux_mode.initializeBFStates(False)
                    profilelevel.mux_tag_source.initializeBFStates(False)
                    profilelevel.mux_tag_source_int_fb.initializeBFStates(False)
                    profilelevel.mux_tag_source_ext_fb.initializeBFStates(False)
                    profilelevel.mux_tag_mode.initializeBFStates(False)
                    profilelevel.pfd.initializeBFStates(False)
                    profilelevel.lf.initializeBFStates(False)
                    profilelevel.n.nEntry.initializeBFStates(False)
                    profilelevel.n.fEntry.initializeBFStates(False)
                    profilelevel.n.mEntry.initializeBFStates(False)
                    profilelevel.n.nzdEntry.initializeBFStates(False)
                    profilelevel.n.initializeBFStates(False)
                    profilelevel.initializeBFStates(False)
                End If

            Next

            allChanels(chancount).dpll.pld._powerbf = {apiBase.channel(chancount).status.dpll_pld.UniqueName}
            allChanels(chancount).dpll.fld._powerbf = {apiBase.channel(chancount).status.dpll_fld.UniqueName}

            ' The APLL loop filter is powered with the channel power-down register and reads the
            ' APLL feedback divide ratio.
            allChanels(chancount).apll.lf._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            allChanels(chancount).apll.lf._dividebfs = {apiBase.channel(chancount).apll.fbdiv_ratio.UniqueName}
            allChanels(chancount).dpll.sdm._linkedgnets = New Collections.Generic.List(Of net_generic)({allChanels(chancount).dpll.net_sdm0, allChanels(chancount).apll.net_pfdin})
            allChanels(chancount).dpll.sdm._linkedcnets = New Collections.Generic.List(Of net_connector)({allChanels(chancount).apll.pfd.net_io(1), allChanels(chancount).apll.lf.net_io(0)})

            ' Each profile's mode mux output net 1 is added to the SDM's links, after the two
            ' fixed APLL nets.
            For Each Mux In allChanels(chancount).dpll.profiles
                allChanels(chancount).dpll.sdm._linkedcnets.Add(Mux.mux_mode.net_io(1))
            Next

            allChanels(chancount).dpll.sdm._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}


            ' The SDM divide is derived from three bitfields: the channel FTW, the holdover
            ' tuning-word status and the holdover tuning-word value.
            allChanels(chancount).dpll.sdm._dividebfs = {apiBase.channel(chancount).dpll.ftw.UniqueName, apiBase.channel(chancount).status.dpll_htw_status.UniqueName, apiBase.channel(chancount).status.dpll_htw.UniqueName}

            allChanels(chancount).dpll.sdm.fEntry._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            allChanels(chancount).dpll.sdm.fEntry._dividebfs = {apiBase.channel(chancount).dpll.ftw.UniqueName}


            allChanels(chancount).dpll.control._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            ' The control block follows the free-run and holdover status bits.
            allChanels(chancount).dpll.control._controlbf = {apiBase.channel(chancount).status.dpll_freerun.UniqueName, apiBase.channel(chancount).status.dpll_holdover.UniqueName}


            allChanels(chancount).dpll.SetManager(chipMgmt.Channels(chancount).Dpll)

            If _enableBindings Then
                allChanels(chancount).dpll.pld.initializeBFStates(False)
                allChanels(chancount).dpll.fld.initializeBFStates(False)
                allChanels(chancount).dpll.sdm.fEntry.initializeBFStates(False)
                allChanels(chancount).dpll.sdm.initializeBFStates(False)
                allChanels(chancount).dpll.control.initializeBFStates(False)
            End If

            allChanels(chancount).apll._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            ' The oscillator calibration reacts to both the per-channel and the all-channel
            ' calibrate bits.
            allChanels(chancount).apll.osc._calbf = {apiBase.channel(chancount).calibrate_reg.UniqueName, apiBase.all_calibrate_reg.UniqueName}
            allChanels(chancount).apll.osc._lockedbf = {apiBase.channel(chancount).status.apll_ld.UniqueName}
            allChanels(chancount).apll.m._linkedgnets = New Collections.Generic.List(Of net_generic)({allChanels(chancount).apll.net_m0, allChanels(chancount).apll.net_m1, allChanels(chancount).apll.net_m2, allChanels(chancount).dpll.net_mux_in1, allChanels(chancount).dpll.net_mux_in2})
            allChanels(chancount).apll.m._linkedcnets = New Collections.Generic.List(Of net_connector)({allChanels(chancount).dpll.mux.net_io(0), allChanels(chancount).apll.pfd.net_io(0)})
            ' Adds the DPLL mux input hop to the M divider's linked hops, alongside the nets
            ' listed above.
            allChanels(chancount).apll.m._linked_hops.Add(allChanels(chancount).dpll.mux_in_hop)

            allChanels(chancount).apll.pfd._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            allChanels(chancount).apll.osc._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            allChanels(chancount).apll.control._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            allChanels(chancount).apll.ld._powerbf = {apiBase.channel(chancount).status.apll_ld.UniqueName}
            allChanels(chancount).apll.m._powerbf = {apiBase.channel(chancount).pd_reg.UniqueName}
            allChanels(chancount).apll.m._dividebfs = {apiBase.channel(chancount).apll.fbdiv_ratio.UniqueName}

            If chancount = 0 Then
                allChanels(chancount).apll.p._linkedgnets = New Collections.Generic.List(Of net_generic)({allChanels(chancount).apll.net_p, allChanels(chancount).dist0.net_0, allChanels(chancount).dist0.net_1, allChanels(chancount).dist0.net_2, allChanels(chancount).dist0.net_3})
                allChanels(chancount).apll.p._linkedcnets = New Collections.Generic.List(Of net_connector)({allChanels(chancount).dist0.outa.qa.net_io(0), allChanels(chancount).dist0.outb.qa.net_io(0), allChanels(chancount).dist0.outc.qa.net_io(0)})
            Else
                allChanels(chancount).apll.p._linkedgnets = New Collections.Generic.List(Of net_generic)({allChanels(chancount).apll.net_p, allChanels(chancount).dist1.net_0, allChanels(chancount).dist1.net_1, allChanels(chancount).dist1.net_2})
                allChanels(chancount).apll.p._linkedcnets = New Collections.Generic.List(Of net_connector)({allChanels(chancount).dist1.outa.qa.net_io(0), allChanels(chancount).dist1.outb.qa.net_io(0)})
            End If

            ' The P divider's power follows the distribution P-divider reset bit, not the channel
            ' power-down register.
            allChanels(chancount).apll.p._powerbf = {apiBase.channel(chancount).distribution.reset_pdiv_reg.UniqueName}
            allChanels(chancount).apll.SetManager(chipMgmt.Channels(chancount).Apll)

            If _enableBindings Then
            End If

            ' Each output is bound to the distribution channel manager with its own Index. Its Q
            ' divider and modulator are linked to the same-index net of every profile's feedback
            ' mux and internal-feedback tag mux.
            For Each output In allChanels(chancount).dist.Outputs
                output.SetManager(chipMgmt.Channels(chancount).DistChannels(output.Index))

                For Each profiles In allChanels(chancount).dpll.profiles
                    output.qa._linkedcnets.Add(profiles.FeedbackMux.net_io(output.Index))
                Next
                For Each innerprofiles In allChanels(chancount).dpll.profiles
                    output.modulator._linkedcnets.Add(innerprofiles.mux_tag_source_int_fb.net_io(output.Index))
                Next
            Next

        Next


        ' Top-level nets are one DPLL, APLL and distribution net per channel: Channel 0 uses dist0
        ' and Channel 1 uses dist1.
        top_level._linkedcnets = New Collections.Generic.List(Of Object)({top_level.Ch0.dpll.net_io(0), top_level.Ch0.apll.net_io(0), top_level.Ch0.dist0.net_io(0), top_level.Ch1.dpll.net_io(0), top_level.Ch1.apll.net_io(0), top_level.Ch1.dist1.net_io(0)})
        top_level._powerbf = {apiBase.all_pd_reg.UniqueName}
        top_level.SetFrequencyLimits(FreqLimits)

        ' Events are enabled and values synced only after all managers are attached, so the first
        ' sync reaches fully wired blocks.
        chipMgmt.EnableEvents()
        chipMgmt.SyncValues()

        ' Runs last, so saved inputs are applied on top of the synced state. A missing or
        ' unparsable file only writes a console message.
        LoadLocalUserInputs()

        ' The cursor is parked at the top-left of the primary working area and hidden.
        ' MainWindow_Activated restores the saved position and shows it again while the window is
        ' not yet loaded.
        Dim rect As System.Drawing.Rectangle
        rect = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea

        OldCurPos = System.Windows.Forms.Cursor.Position
        System.Windows.Forms.Cursor.Hide()
        System.Windows.Forms.Cursor.Position = New System.Drawing.Point(rect.Left, rect.Top)
    End Sub

    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' IsLoaded turns True at the Loaded event, so activations after that leave the cursor
        ' alone.
        If Not IsLoaded Then
            ' first activation: restore the cursor hidden during construction
            System.Windows.Forms.Cursor.Position = OldCurPos
            System.Windows.Forms.Cursor.Show()
        End If
    End Sub

    ''' <summary>
    ''' Upper-cases the name and, for the listed derivatives, overrides Globals feature flags,
    ''' auxiliary-reference count and minimum frequency. Any other name, including the one the
    ''' constructor passes, matches Case Else and keeps the Globals defaults.
    ''' </summary>
    Public Sub SetDerivativeOptions(ByVal device_name As String)

        Globals.PRODUCT_NAME = device_name.ToUpper()
        Select Case Globals.PRODUCT_NAME
            Case "AD9545"
                Globals.HasDigitizedClocking = False
                Globals.NumAuxRefs = 2
                Globals.IsAuxRefLegacy = True
                Globals.IsTdcLegacy = True
            Case "AD9544"
                Globals.HasDigitizedClocking = False
                Globals.HasAuxRefs = False
                Globals.NumAuxRefs = 0
                Globals.HasExtTagging = False
                Globals.HasAuxNcos = False
                Globals.HasTimeStamping = False
                Globals.IsTdcLegacy = True
            Case "AD9543"
                Globals.HasDigitizedClocking = False
                Globals.NumAuxRefs = 2
                Globals.IsAuxRefLegacy = True
                Globals.Has1HzOperation = False
                Globals.MinFrequency = 2000 * Globals.Hz_to_Default
            Case "AD9542"
                Globals.HasDigitizedClocking = False
                Globals.HasAuxRefs = False
                Globals.NumAuxRefs = 0
                Globals.HasExtTagging = False
                Globals.HasIntTagging = False
                Globals.HasAuxNcos = False
                Globals.HasTimeStamping = False
                Globals.Has1HzOperation = False
                Globals.MinFrequency = 2000 * Globals.Hz_to_Default

            Case "AD80481"
                Globals.HasDigitizedClocking = False
                Globals.HasDataCapture = True
            Case Else

        End Select

        ' The window title and local data folder both embed the upper-cased product name.
        Me.Title = Globals.PRODUCT_NAME & " Evaluation Software"
        ' The folder is LocalApplicationData, then a fixed folder, then the product name followed
        ' by "EvalSoftware", joined with the platform separator.
        localFileDir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & Path.DirectorySeparatorChar & "Example Vendor" & Path.DirectorySeparatorChar & Globals.PRODUCT_NAME & "EvalSoftware"
    End Sub

    ''' <summary>
    ''' All values are scaled into the default unit through Globals.MHz_to_Default or Hz_to_Default.
    ''' Derived entries must follow the entries they copy: the reference minimums copy .dpll.dpd,
    ''' and max .dpll.ndiv copies .dist.fout, which is set just before it.
    ''' </summary>
    Protected Sub ConfigureFreqLimits()
        With FreqLimits.min
            .control = 0.0 * Globals.MHz_to_Default

            .sysclk.fin = 16.0 * Globals.MHz_to_Default
            .sysclk.xtal = 25.0 * Globals.MHz_to_Default
            .sysclk.vco = 2250.0 * Globals.MHz_to_Default
            ' Worked value: 2250 MHz / 255 ≈ 8.82 MHz.
            .sysclk.pfd = .sysclk.vco / 255.0

            .dpll.dpd = Globals.MinFrequency 'Hz
            .dpll.ndiv = .dpll.dpd 'Hz
            .dpll.slow_mode = 2000 * Globals.Hz_to_Default

            .inputs.ref_diff = .dpll.dpd 'Hz
            .inputs.ref_dc_lvds = .dpll.dpd 'Hz
            .inputs.ref_se = .dpll.dpd 'Hz
            .inputs.auxref = .dpll.dpd 'Hz
            .inputs.auxnco = .dpll.dpd 'Hz
            .inputs.iuts = .dpll.dpd
            With .inputs.demod
                .band0.balance = 0.5 * Globals.MHz_to_Default
                .band0.unbalance = 0.5 * Globals.MHz_to_Default
                .band1.balance = 1.0 * Globals.MHz_to_Default
                .band1.unbalance = 1.0 * Globals.MHz_to_Default
            End With
            ' Worked value: 2250 MHz / 13.95 ≈ 161.3 MHz. 13.95 is the same SDM ratio ceiling used
            ' for the DDS limits in the constructor.
            .apll.pfd = .sysclk.vco / 13.95 'Hz
            ' Two-element VCO ranges. The minimum array holds the lower edges (2424 and 3232 MHz)
            ' and the maximum array the upper edges (3232 and 4040 MHz).
            .apll.vco = {2424.0 * Globals.MHz_to_Default, 3232.0 * Globals.MHz_to_Default} 'Hz
            ' Worked value: 2250 MHz / 3 = 750 MHz.
            .dist.fin = .sysclk.vco / 3
            .dist.fout = Globals.MinFrequency 'Hz
        End With

        With FreqLimits.max
            .control = 0.0001 * Globals.MHz_to_Default
            .sysclk.fin = 400.0 * Globals.MHz_to_Default
            .sysclk.xtal = 60.0 * Globals.MHz_to_Default
            .sysclk.vco = 2415.0 * Globals.MHz_to_Default
            .sysclk.pfd = 300.0 * Globals.MHz_to_Default
            .dpll.dpd = 200000 * Globals.Hz_to_Default 'Hz
            .dpll.slow_mode = 2000 * Globals.Hz_to_Default

            .inputs.ref_diff = 750.0 * Globals.MHz_to_Default
            .inputs.ref_dc_lvds = 450.0 * Globals.MHz_to_Default
            .inputs.ref_se = 500.0 * Globals.MHz_to_Default
            .inputs.auxref = 160.0 * Globals.MHz_to_Default
            ' 2^16 - 1 = 65535 Hz.
            .inputs.auxnco = (2 ^ 16 - 1) * Globals.Hz_to_Default
            .inputs.iuts = .dpll.dpd

            With .inputs.demod
                .band0.balance = 40 * Globals.MHz_to_Default
                .band0.unbalance = 60 * Globals.MHz_to_Default
                .band1.balance = 120.0 * Globals.MHz_to_Default
                .band1.unbalance = 180.0 * Globals.MHz_to_Default
            End With
            .apll.pfd = 350.0 * Globals.MHz_to_Default 'Hz
            .apll.vco = {3232.0 * Globals.MHz_to_Default, 4040.0 * Globals.MHz_to_Default} 'Hz
            ' Upper edge of the second VCO range over 2: 4040 / 2 = 2020 MHz.
            .dist.fin = .apll.vco(1) / 2
            .dist.fout = 500.0 * Globals.MHz_to_Default
            .dpll.ndiv = .dist.fout
        End With

    End Sub

    ''' <summary>
    ''' Copies the constructor's divider and bandwidth bounds onto the system-clock dividers and the
    ''' Channel 0 blocks only: profiles, APLL M, SDM and dist0 Q dividers. The SDM gets maximums but
    ''' no minimums here.
    ''' </summary>
    Public Sub Set_divide_limits()

        top_level.sysclk.input_divider._divmin = div_min_j1
        top_level.sysclk.k._divmin = div_min_k
        For Each profile In top_level.Ch0.dpll.profiles
            profile.n._divmin = div_min_n_total
            profile.n.nEntry._divmin = div_min_n
            profile.n.fEntry._divmin = div_min_n_frac
            profile.n.mEntry._divmin = div_min_n_mod
            profile.lf._bwmin = bw_min_dpll
        Next
        top_level.Ch0.apll.m._divmin = div_min_m
        top_level.Ch0.dist0.outa.qa._divmin = div_min_q
        top_level.Ch0.dist0.outb.qa._divmin = div_min_q
        top_level.Ch0.dist0.outc.qa._divmin = div_min_q


        top_level.sysclk.input_divider._divmax = div_max_j1
        top_level.sysclk.k._divmax = div_max_k
        For Each profile In top_level.Ch0.dpll.profiles
            profile.n._divmax = div_max_n_total
            profile.n.nEntry._divmax = div_max_n
            profile.n.fEntry._divmax = div_max_n_frac
            profile.n.mEntry._divmax = div_max_n_mod
            profile.lf._bwmax = bw_max_dpll
        Next
        top_level.Ch0.dpll.sdm._divmax = div_max_dds_total
        top_level.Ch0.dpll.sdm.fEntry._divmax = div_max_dds_ftw
        top_level.Ch0.dpll.sdm.mEntry._divmax = div_max_dds_mod
        top_level.Ch0.apll.m._divmax = div_max_m
        top_level.Ch0.dist0.outa.qa._divmax = div_max_q
        top_level.Ch0.dist0.outb.qa._divmax = div_max_q
        top_level.Ch0.dist0.outc.qa._divmax = div_max_q
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        mnuVersion.Header = "v" & GetAppVersionString()
        PinDescriptionReader.IsPageViewEnabled = False
    End Sub

    ''' <summary>
    ''' Replaces the flashing wizard-button animations with the solid ones, then stops the timer so
    ''' it acts once. It also asks WPF to re-evaluate command enablement.
    ''' </summary>
    Sub dispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        btn_wizard.BeginStoryboard(DirectCast(Me.Resources("SolidAnimation"), Storyboard))
        btn_wizard.BeginStoryboard(DirectCast(Me.Resources("SolidAnimation_bb"), Storyboard))
        dt.Stop()
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Saves user inputs before _open is cleared. This runs on normal window closing, not on
        ' the End statement in mnuExit_Click.
        SaveLocalUserInputs()
        _open = False
    End Sub

    Public Sub RefreshUI()
        Activate()
    End Sub

    Public Sub get_descriptive_info()
    End Sub

    ''' <summary>
    ''' Writes one JSON object whose content comes from chipMgmt.JsonSave into the UserInputs file.
    ''' LoadLocalUserInputs reads a top-level UserInputs token back from that file. Any exception is
    ''' reduced to a console message.
    ''' </summary>
    Private Sub SaveLocalUserInputs()
        Dim outputfileName = localFileDir & Path.DirectorySeparatorChar & userInputLocalName & "." & configExt
        Dim sb As New StringBuilder()
        Dim writer As JsonTextWriter = New JsonTextWriter(New StringWriter(sb))
        writer.Formatting = Formatting.Indented
        Try
            writer.WriteStartObject()
            chipMgmt.JsonSave(writer)
            writer.WriteEndObject()
            My.Computer.FileSystem.WriteAllText(outputfileName, sb.ToString(), False)
        Catch ex As Exception
            Console.Write("Error saving user inputs!")
        End Try


    End Sub

    ''' <summary>
    ''' Returns False when the file is missing or does not parse, and the constructor ignores the
    ''' result. SelectToken returns Nothing when the key is absent, and that is passed on to
    ''' chipMgmt.JsonLoad.
    ''' </summary>
    Private Function LoadLocalUserInputs() As Boolean
        Dim inputFileName = localFileDir & Path.DirectorySeparatorChar & userInputLocalName & "." & configExt
        Try
            Dim jsonLoaded As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(My.Computer.FileSystem.ReadAllText(inputFileName))
            chipMgmt.JsonLoad(jsonLoaded.SelectToken("UserInputs"))
            Return True
        Catch ex As Exception
            Console.Write("Error loading local user data!")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the "wizard" token of the saved wizard file into the caller's writer. A missing file,
    ''' bad JSON or a missing key ends in the Catch and returns False.
    ''' </summary>
    Private Function writeLocalWizConfig(ByRef writer As JsonWriter) As Boolean
        Dim inputFileName = localFileDir & Path.DirectorySeparatorChar & wizConfigLocalName & "." & configExt
        Try
            Dim jsonLoaded As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(My.Computer.FileSystem.ReadAllText(inputFileName))
            writer.WritePropertyName("wizard")
            Dim wtoksel As Newtonsoft.Json.Linq.JToken = jsonLoaded.SelectToken("wizard")
            writer.WriteToken(wtoksel.CreateReader)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the open wizard's live state and falls back to the saved wizard file when the wizard
    ''' window was never created.
    ''' </summary>
    Private Sub WriteWizConfig(ByRef writer As JsonWriter)
        If Not (IsNothing(_wiz)) Then
            _wiz.WriteWizConfigJson(writer)

        Else
            writeLocalWizConfig(writer)
        End If
    End Sub

    ''' <summary>
    ''' Emits registers in array order as "0x" plus a four-digit upper-case address mapped to "0x"
    ''' plus the value, so register "3ff" becomes "0x03FF". The loop stops at the first register
    ''' 3FFF whose value is not F9, and that entry is left out.
    ''' </summary>
    Private Sub WriteRegisterMap(ByRef writer As JsonWriter, ByRef regmap As STPStructure)
        writer.WritePropertyName("RegisterMap")
        writer.WriteStartObject()
        For index As Long = LBound(regmap.RegisterMap.Registers) To UBound(regmap.RegisterMap.Registers)
            Dim entry = regmap.RegisterMap.Registers(index)
            If (entry.RegisterNumberHex.ToUpper() = "3FFF" And entry.ValueHex.ToUpper() <> "F9") Then
                Exit For
            End If
            writer.WritePropertyName("0x" & entry.RegisterNumberHex.ToUpper().PadLeft(4, "0"c))
            writer.WriteValue("0x" & entry.ValueHex)
        Next

        writer.WriteEndObject()

    End Sub

    ''' <summary>
    ''' Layout is a root object with a lower-case product key (_gui_version, _die_version, empty
    ''' notes, bitfields, read only), then RegisterMap, then chipMgmt.JsonSave's output, then the
    ''' wizard section. LoadSetupJsonFile reads the product key's bitfields, UserInputs and wizard.
    ''' The text is built in memory and written only at the end, so any exception returns False
    ''' without touching the file.
    ''' </summary>
    Public Function SaveSetupJson(FilePath As String, ByVal apiBase As Container, includeDefaults As Boolean, ByRef regmap As STPStructure) As Boolean
        'Save Setup
        Try
            Dim sb As New StringBuilder()
            Dim writer As JsonTextWriter = New JsonTextWriter(New StringWriter(sb))
            writer.Formatting = Formatting.Indented

            writer.WriteStartObject()
            writer.WritePropertyName(Globals.PRODUCT_NAME.ToLower)
            writer.WriteStartObject() 'product
            writer.WritePropertyName("_gui_version")
            writer.WriteValue(My.Application.Info.Version.ToString)

            writer.WritePropertyName("_die_version")
            writer.WriteValue(apiBase.serial_port.id_part.ValueString)


            writer.WritePropertyName("notes")
            writer.WriteStartObject()
            writer.WriteEndObject()

            writer.WritePropertyName("bitfields")
            apiBase.ConfigJson(writer, includeDefaults)

            writer.WritePropertyName("read only")
            apiBase.ReadOnlyJson(writer, includeDefaults)

            writer.WriteEndObject() 'product

            WriteRegisterMap(writer, regmap)

            chipMgmt.JsonSave(writer)
            WriteWizConfig(writer)

            writer.WriteEndObject()

            Dim buffer As String = sb.ToString()
            My.Computer.FileSystem.WriteAllText(FilePath, buffer, False)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores only the "wizard" section of a loaded configuration in the local wizard file, where
    ''' writeLocalWizConfig finds it on the next save. A configuration without that section returns
    ''' False.
    ''' </summary>
    Private Function saveLocalWizConfig(json As Newtonsoft.Json.Linq.JObject) As Boolean
        Dim outputfileName = localFileDir & Path.DirectorySeparatorChar & wizConfigLocalName & "." & configExt
        Dim sb As New StringBuilder()
        Dim writer As JsonTextWriter = New JsonTextWriter(New StringWriter(sb))
        writer.Formatting = Formatting.Indented
        Try
            writer.WriteStartObject()
            writer.WritePropertyName("wizard")
            Dim wtok = json.SelectToken("wizard")
            writer.WriteToken(wtok.CreateReader)
            writer.WriteEndObject()
            Dim buffer As String = sb.ToString
            My.Computer.FileSystem.WriteAllText(outputfileName, buffer, False)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' With no wizard window, the loaded wizard settings are kept in the local file instead of
    ''' being applied.
    ''' </summary>
    Private Function LoadWizConfig(json As Newtonsoft.Json.Linq.JObject) As Boolean
        If Not (IsNothing(_wiz)) Then
            Return _wiz.LoadJsonFile(json)
        Else
            Return saveLocalWizConfig(json)
        End If
    End Function

    ''' <summary>
    ''' The result records UnknownSettings from apiBase.loadFromJson and WizardLoaded from
    ''' LoadWizConfig. UserInputsLoaded is set False only when the UserInputs section exists but
    ''' fails to load.
    ''' </summary>
    Public Function LoadSetupJsonFile(FilePath As String) As ConfigFileLoadResults
        Dim ret As New ConfigFileLoadResults
        ' Both real tab characters and the two-character text \t are replaced by a space before
        ' parsing. The second replacement also alters escaped tabs inside JSON strings.
        ' A file that cannot be read or parsed is taken as one without the product key.
        Dim json As New Newtonsoft.Json.Linq.JObject
        Try
            json = Newtonsoft.Json.Linq.JObject.Parse(My.Computer.FileSystem.ReadAllText(FilePath).Replace(vbTab, " ").Replace("\t", " "))
        Catch ex As Exception
        End Try
        ' Looks up the product key in lower case, matching what SaveSetupJson writes.
        Dim jsonSetup As Newtonsoft.Json.Linq.JObject = json.SelectToken(Globals.PRODUCT_NAME.ToLower)

        If jsonSetup Is Nothing Then
            ret.Success = False
            ret.UserInputsLoaded = False
            ret.WizardLoaded = False
            Return ret
        End If


        ' Bitfields are applied before user inputs and wizard data.
        ret.UnknownSettings = apiBase.loadFromJson(jsonSetup("bitfields"))
        Dim userInputS As JObject = json.SelectToken("UserInputs")

        If Not IsNothing(userInputS) Then
            Try
                chipMgmt.JsonLoad(userInputS)
            Catch ex As Exception
                ret.UserInputsLoaded = False
            End Try
        End If
        ret.WizardLoaded = LoadWizConfig(json)
        Return ret
    End Function

#Region "Load Setup File"
    ''' <summary>
    ''' Flattens a JSON tree into bitfield names. An object appends its _name (or, failing that, its
    ''' _index) to the prefix, each other key adds "_key", and array elements add "_". At a leaf,
    ''' the first character is dropped, the name lower-cased and the value converted to hex. For
    ''' example, {"chan":{"_index":0,"en":1}} with prefix "" gives "_chan0_en", which sets chan0_en
    ''' to "1". Values that are not integers, such as "1.5", are appended to log and the rest
    ''' continues.
    ''' </summary>
    Public Sub loadFromJson(ByVal obj As JToken, ByVal s As String, ByRef log As String)
        Dim name As String = s
        If obj.Type = JTokenType.Object Then
            Dim tempDict As JObject = obj
            If tempDict.ContainsKey("_name") Then
                name += tempDict("_name").ToString()
            ElseIf tempDict.ContainsKey("_index") Then
                name += tempDict("_index").ToString()
            End If

            For Each element As KeyValuePair(Of String, JToken) In tempDict
                If element.Key <> "_index" And element.Key <> "_name" Then
                    loadFromJson(element.Value, name + "_" + element.Key, log)
                End If
            Next
        ElseIf obj.Type = JTokenType.Array Then
            For Each element As JToken In obj
                loadFromJson(element, name + "_", log)
            Next
        Else
            Try
                DevCommWrapper.SetBitfield(name.Substring(1).ToLower(), Hex(Convert.ToInt64(obj.ToString())))
            Catch ex As Exception
                Console.WriteLine(name.Substring(1) + " = " + obj.ToString())
                log = log & vbCrLf & "Error loading: " + name.Substring(1) + " = " + obj.ToString()
            End Try

        End If


    End Sub
#End Region

    ''' <summary>
    ''' Events stay disabled and the device is reset before loading. A failed load shows the
    ''' results, re-enables events and resyncs. A successful one issues an IO update first, then
    ''' re-enables and syncs, and then re-checks PFD errors on both channels' profiles by Channel
    ''' 0's profile count.
    ''' </summary>
    Private Sub mnuLoadJson_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoadJson.Click
        ' We will presume loading from .json file will always be from the "Load File" location
        Dim openFile As New OpenFileDialog
        openFile.DefaultExt = ".json"
        openFile.Filter = "Setup Files (.json)|*.json"

        Dim FilePath As String = Nothing

        ' ShowDialog returns a nullable Boolean, so cancelling leaves FilePath as Nothing and
        ' nothing else happens.
        If openFile.ShowDialog Then FilePath = openFile.FileName

        If Not (FilePath Is Nothing) Then

            chipMgmt.DisableEvents()
            DevCommWrapper.Reset()
            ' Requires a root key equal to the lower-cased product name. Its absence, or a file
            ' that cannot be read or parsed, gives Success False.
            Dim configload As ConfigFileLoadResults = LoadSetupJsonFile(FilePath)
            If Not (configload.Success) Then
                configload.ShowResultsMessage()
                chipMgmt.EnableEvents()
                chipMgmt.SyncValues()
                Return
            End If

            ClkViewModel.Controller.PerformIOUpdate()
            chipMgmt.EnableEvents()
            chipMgmt.SyncValues()

            For i = 0 To top_level.Ch0.dpll.profiles.Count - 1
                top_level.Ch0.dpll.profiles(i).pfd.error_check(0)
                top_level.Ch1.dpll.profiles(i).pfd.error_check(0)
            Next

            ' Refs 0/1 map to wizard RefA/RefAA and refs 2/3 to RefB/RefBB. In differential mode
            ' only the even ref is copied; in single-ended mode the odd partner's enable and
            ' format are copied too. Only an open wizard takes them.
            If Not IsNothing(_wiz) Then
            If (chipMgmt.InputSources.Refs(0).DifferentialEnable) Then
                _wiz.wizTop.Sources.Refs.RefA.ReceiverMode = RefPrimaryManager.ReceiverMode.Diff
                _wiz.wizTop.Sources.Refs.RefA.DiffFormat.SelectedIndex = chipMgmt.InputSources.Refs(0).DifferentialModeBitfieldValue
            Else
                _wiz.wizTop.Sources.Refs.RefA.ReceiverMode = RefPrimaryManager.ReceiverMode.SE
                _wiz.wizTop.Sources.Refs.RefA.SeFormat.SelectedIndex = chipMgmt.InputSources.Refs(0).SingleEndedModeBitfieldValue
                _wiz.wizTop.Sources.Refs.RefAA.Enable = chipMgmt.InputSources.Refs(1).Enabled
                _wiz.wizTop.Sources.Refs.RefAA.SeFormat.SelectedIndex = chipMgmt.InputSources.Refs(1).SingleEndedModeBitfieldValue
            End If

            If (chipMgmt.InputSources.Refs(2).DifferentialEnable) Then
                _wiz.wizTop.Sources.Refs.RefB.ReceiverMode = RefPrimaryManager.ReceiverMode.Diff
                _wiz.wizTop.Sources.Refs.RefB.DiffFormat.SelectedIndex = chipMgmt.InputSources.Refs(2).DifferentialModeBitfieldValue
            Else
                _wiz.wizTop.Sources.Refs.RefB.ReceiverMode = RefPrimaryManager.ReceiverMode.SE
                _wiz.wizTop.Sources.Refs.RefB.SeFormat.SelectedIndex = chipMgmt.InputSources.Refs(2).SingleEndedModeBitfieldValue
                _wiz.wizTop.Sources.Refs.RefBB.Enable = chipMgmt.InputSources.Refs(3).Enabled
                _wiz.wizTop.Sources.Refs.RefBB.SeFormat.SelectedIndex = chipMgmt.InputSources.Refs(3).SingleEndedModeBitfieldValue
            End If
            End If

            ' The calibrate bit and then the sync bit are each written 0, 1, 0 with an IO update
            ' after every write. Each edge therefore reaches the device in its own update.
            If MsgBox("Device has been loaded." & vbCrLf & vbCrLf & "Issue VCO calibrations and output synchronization?" & vbCrLf & configload.Message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Device Loaded") = MsgBoxResult.Yes Then
                ' Issue all calibrations
                Call DevCommWrapper.SetBitfield(apiBase.all_calibrate_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_calibrate_reg.UniqueName, Hex(1))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_calibrate_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()

                ' Issue all soft syncs
                Call DevCommWrapper.SetBitfield(apiBase.all_sync_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_sync_reg.UniqueName, Hex(1))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_sync_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()
            End If
            Activate()
        End If


    End Sub

    Private Sub mnuSaveJson_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveJson.Click
        Call SaveConfigurationJson(True)
    End Sub

    Private Sub mnuSaveNonDefaultJson_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveNonDefaultJson.Click
        Call SaveConfigurationJson(False)
    End Sub

    ''' <summary>
    ''' Synchronises the device into the cache before the dialog opens. The register map is read
    ''' after a path is chosen, and a non-Nothing return is treated as the device error text.
    ''' </summary>
    Private Sub SaveConfigurationJson(includeDefaults As Boolean)
        ' We will presume saving to .json file will always be from the "Save File" location
        DevCommWrapper.SynchronizeDeviceToCache()

        Dim saveFile As New SaveFileDialog()
        saveFile.DefaultExt = ".json"
        saveFile.Filter = "Configuration Files (.json)|*.json"

        Dim FilePath As String = Nothing
        If saveFile.ShowDialog Then FilePath = saveFile.FileName

        If Not (FilePath Is Nothing) Then
            Dim regmapRet As String
            Dim regmap As New STPStructure

            regmapRet = DevCommWrapper.GetRegisterMapFromDevice(regmap.RegisterMap)

            If (regmapRet <> Nothing) Then
                MsgBox("An error occurred while trying to query device state.  Please ensure device is connected and operational." & vbCrLf & vbCrLf & "Returned error message was:" & vbCrLf & vbCrLf & regmapRet, MsgBoxStyle.Exclamation, "Device Access Error")
                Return
            End If

            ' includeDefaults is passed through to ConfigJson and ReadOnlyJson, so the non-default
            ' menu item omits default bitfields from those two sections.
            If Not SaveSetupJson(FilePath, apiBase, includeDefaults, regmap) Then
                MsgBox("Unable to save configuration file." & vbCrLf & "Please check that save location is available to be written.", MsgBoxStyle.Exclamation, "Configuration File Save Error")
            Else
                MsgBox("Configuration File has been saved to the following location:" & vbCrLf & vbCrLf & FilePath, MsgBoxStyle.Information, "File Saved")
            End If
        End If

    End Sub

    ''' <summary>
    ''' The file is parsed before anything touches the device, so a syntax error leaves the device
    ''' unreset. The device is reset only after a successful parse.
    ''' </summary>
    Private Sub mnuLoadSetup_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoadSetup.Click
        'IMPORTANT!!!: Setup files are planned to only be loaded within this software.

        Dim openFile As New OpenFileDialog
        openFile.DefaultExt = ".stp"
        openFile.Filter = "Setup Files (.stp)|*.stp"

        Dim FilePath As String = Nothing

        If openFile.ShowDialog Then FilePath = openFile.FileName

        If Not (FilePath Is Nothing) Then
            Dim regmap As New STPStructure
            ' legacy is set before parsing, so ParseSTPFile sees the non-legacy setting.
            regmap.legacy = False
            If Not fio.ParseSTPFile(FilePath, regmap, Globals.THIS_WIZARD_INPUT_STRUCTURE) Then
                MsgBox("Unable to parse Setup File due to syntax corruption.  Please check file *format* and compare against functioning file.", MsgBoxStyle.Exclamation, "Setup File Format Error")
                Return
            End If

            ' Reset the device before loading the setup file.
            DevCommWrapper.Reset()

            ' Load the register map into the PGUI
            Dim ret As String = "Unknown Failure"
            ' The header must match PRODUCT_NAME exactly, which is upper case. Otherwise the
            ' "Wrong Product" text is reported as a load error.
            If (regmap.Header.Product = Globals.PRODUCT_NAME) Then
                ret = DevCommWrapper.LoadDeviceWithRegisterMap(regmap.RegisterMap)
            Else
                ret = "Wrong Product"
            End If

            If (ret <> Nothing) Then
                MsgBox("Setup File parsed, but the device was unable to be loaded with the file contents.  Please check file *contents* and compare against functioning file." & vbCrLf & vbCrLf & "Returned error message was:" & vbCrLf & vbCrLf & ret, MsgBoxStyle.Exclamation, "Setup File Content Error")
                Return
            End If
            If MsgBox(("Device has been loaded." & vbCrLf & "Issue VCO calibrations and output synchronization?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "Device Loaded") = MsgBoxResult.Yes Then
                ' Issue all calibrations
                Call DevCommWrapper.SetBitfield(apiBase.all_calibrate_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_calibrate_reg.UniqueName, Hex(1))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_calibrate_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()

                ' Issue all soft syncs
                Call DevCommWrapper.SetBitfield(apiBase.all_sync_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_sync_reg.UniqueName, Hex(1))
                ClkViewModel.Controller.PerformIOUpdate()
                Call DevCommWrapper.SetBitfield(apiBase.all_sync_reg.UniqueName, Hex(0))
                ClkViewModel.Controller.PerformIOUpdate()
            End If
            Activate()
        End If

    End Sub

    ''' <summary>
    ''' Reads the whole register map before showing the dialog, so device errors appear before a
    ''' file is chosen.
    ''' </summary>
    Private Sub mnuSaveSetup_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveSetup.Click
        Call get_descriptive_info()
        Dim regmap As New STPStructure
        Dim ret As String = DevCommWrapper.GetRegisterMapFromDevice(regmap.RegisterMap)
        If (ret <> Nothing) Then
            MsgBox("An error occurred while trying to query device state.  Please ensure device is connected and operational." & vbCrLf & vbCrLf & "Returned error message was:" & vbCrLf & vbCrLf & ret, MsgBoxStyle.Exclamation, "Device Access Error")
            Return
        End If

        Dim openFile As New SaveFileDialog
        openFile.DefaultExt = ".stp"
        openFile.Filter = "Setup Files (.stp)|*.stp"

        Dim FilePath As String = Nothing

        If openFile.ShowDialog Then FilePath = openFile.FileName

        If Not (FilePath Is Nothing) Then
            If Not fio.SaveSTPFile(FilePath, regmap) Then
                MsgBox("Unable to save setup file.  Please check that save location is available to be written.", MsgBoxStyle.Exclamation, "Setup File Save Error")
            Else
                MsgBox("Setup File has been saved to the following location:" & vbCrLf & vbCrLf & FilePath, MsgBoxStyle.Information, "File Saved")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as mnuSaveSetup_Click except that only non-default registers are read.
    ''' </summary>
    Private Sub mnuSaveNonDefaultSetup_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveNonDefaultSetup.Click
        Call get_descriptive_info()
        Dim regmap As New STPStructure
        Dim ret As String = DevCommWrapper.GetNonDefaultRegisterMapFromDevice(regmap.RegisterMap)
        If (ret <> Nothing) Then
            MsgBox("An error occurred while trying to query device state.  Please ensure device is connected and operational." & vbCrLf & vbCrLf & "Returned error message was:" & vbCrLf & vbCrLf & ret, MsgBoxStyle.Exclamation, "Device Access Error")
            Return
        End If

        Dim openFile As New SaveFileDialog
        openFile.DefaultExt = ".stp"
        openFile.Filter = "Setup Files (.stp)|*.stp"

        Dim FilePath As String = Nothing

        If openFile.ShowDialog Then FilePath = openFile.FileName

        If Not (FilePath Is Nothing) Then
            If Not fio.SaveSTPFile(FilePath, regmap) Then
                MsgBox("Unable to save setup file.  Please check that save location is available to be written.", MsgBoxStyle.Exclamation, "Setup File Save Error")
            Else
                MsgBox("Setup File has been saved to the following location:" & vbCrLf & vbCrLf & FilePath, MsgBoxStyle.Information, "File Saved")
            End If
        End If
    End Sub


    Private Sub mnuSelectHardware_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectHardware.Click
        ' Open the hardware selection window.  Once a new selection is processed, it'll reset the devices.
        DevCommWrapper.SelectHardwareWindow()
    End Sub

    Private Sub mnuOptions_Click(sender As Object, e As RoutedEventArgs) Handles mnuOptions.Click

    End Sub

    Private Sub mnuEnablePolling_Click(sender As Object, e As RoutedEventArgs) Handles mnuEnablePolling.Click
        DevCommWrapper.SetPollingEnabled(mnuEnablePolling.IsChecked)
    End Sub

    ''' <summary>
    ''' IsNumeric accepts forms such as "12.5" or "1e3". CLng rounds to even, so "75.5" becomes 76
    ''' while "12.5" becomes 12 and is rejected. Overflow such as "1e30" is caught and treated as 0.
    ''' Any result under 50, or a cancelled box, keeps the old interval.
    ''' </summary>
    Private Sub mnuPollingInterval_Click(sender As Object, e As RoutedEventArgs) Handles mnuPollingInterval.Click
        Dim inputstring As String = Nothing
        inputstring = InputBox("Input new polling interval in mS:", "Polling Interval Required", DevCommWrapper.PollingIntervalTime.ToString)
        If IsNumeric(inputstring) Then
            Dim newpollingtime As Long = 0
            Try
                newpollingtime = CLng(inputstring)
            Catch ex As Exception
                newpollingtime = 0
            End Try
            ' Polling frequency is rate-limited based on number of devices in the scan chain.
            ' Polling interval must be at least 50mS.
            If newpollingtime >= 50 Then
                DevCommWrapper.PollingIntervalTime = newpollingtime
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both menu checks persist at once through My.Settings.Save.
    ''' </summary>
    Private Sub mnuLaunchWiz_check_changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLanchWiz.Checked, mnuLanchWiz.Unchecked
        My.Settings.lwiz = mnuLanchWiz.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub mnuSaveAdvSetup_check_changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSaveAdvSetup.Checked, mnuSaveAdvSetup.Unchecked
        My.Settings._dtldinfo = mnuSaveAdvSetup.IsChecked
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' End stops the process immediately, so MainWindow_Closing does not run and
    ''' SaveLocalUserInputs is not called on this path.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        End
    End Sub

    Private Sub mnuMemoryMapViewer_Click(sender As Object, e As RoutedEventArgs) Handles mnuMemoryMapViewer.Click
        Dim mmvWindow As New MemoryMapViewer
        mmvWindow.Show()
    End Sub

    Private Sub mnuDebugWindow_Click(sender As Object, e As RoutedEventArgs) Handles mnuDebugWindow.Click
        ' launches the Debug Window, where additional bitfields may be available to modify a single specific only
        Dim dbgWindow As DebugWindow = New DebugWindow
        dbgWindow.Show()
        dbgWindow.Activate()
    End Sub

    Private Sub SelectHardware_Click(sender As Object, e As RoutedEventArgs)
        ' Open the hardware selection window.  Once a new selection is processed, it'll reset the devices.
        DevCommWrapper.SelectHardwareWindow()
    End Sub

    Private Function GetAppVersionString() As String
        Dim ApplicationInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = My.Application.Info
        Dim BuildType As String = " Beta"
        If ApplicationInfo.Version.Major > 0 And ApplicationInfo.Version.MinorRevision = 0 Then BuildType = ""
        Dim result As String = ApplicationInfo.Version.ToString() + BuildType
        ApplicationInfo = Nothing
        Return result
    End Function

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim BuildType As String = GetAppVersionString()
        Dim ApplicationInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = My.Application.Info

        MsgBox(ApplicationInfo.Title + vbLf + "Version " + BuildType + vbLf + vbLf + ApplicationInfo.Copyright, MsgBoxStyle.Information, "About")
        ApplicationInfo = Nothing
    End Sub

    Private Sub mnuRegisterMapWindow_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuRegisterMapWindow.Click

        btn_reg_map_Click(btn_reg_map, e)

    End Sub

#Region "Popup Windows"


    ''' <summary>
    ''' Keeps three copies of the auto IO update flag in step: the saved setting,
    ''' DevCommWrapper._update and the controller's IsAutoIOUpdateEnabled.
    ''' </summary>
    Private Sub mnuEnableAutoIOU_Checked_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEnableAutoIOU.Checked, mnuEnableAutoIOU.Unchecked
        My.Settings.autoupdate = mnuEnableAutoIOU.IsChecked
        My.Settings.Save()
        DevCommWrapper._update = My.Settings.autoupdate
        ClkViewModel.Controller.IsAutoIOUpdateEnabled = My.Settings.autoupdate
    End Sub


    ' Main LPC Controller Window
    Private Sub btn_engineering_mode_Click(sender As Object, e As RoutedEventArgs) Handles btn_engineering_mode.Click

        Dim wind As ENGWindow
        wind = New ENGWindow
        _openWin("Engineering Space", wind)

    End Sub
    Private Sub btn_reset_Click(sender As Object, e As RoutedEventArgs) Handles btn_reset.Click
        DevCommWrapper.Reset()
    End Sub
    ''' <summary>
    ''' The wizard is created once, owned by this window and given the shared apiBase and chipMgmt.
    ''' Later clicks reuse the same instance, which also makes WriteWizConfig and LoadWizConfig use
    ''' its live state.
    ''' </summary>
    Private Sub btn_wizard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_wizard.Click

        Me.btn_wizard.BeginStoryboard(DirectCast(Me.Resources("SolidAnimation"), Storyboard))
        Me.btn_wizard.BeginStoryboard(DirectCast(Me.Resources("SolidAnimation_bb"), Storyboard))
        If IsNothing(_wiz) Then
            _wiz = New frmWizardUpdated
            _wiz.WindowStartupLocation = WindowStartupLocation.CenterOwner
            _wiz.Owner = Me
            _wiz.SetReferences(apiBase, chipMgmt)
            _openWin("Frequency Configuration Wizard", _wiz)
        Else
            _openWin("Frequency Configuration Wizard", _wiz)
        End If
    End Sub
    ''' <summary>
    ''' Pulses the all-sync bit 0, 1, 0 through the bitfield API, with a device IO update after each
    ''' write.
    ''' </summary>
    Private Sub btn_sync_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_sync.Click

        apiBase.all_sync_reg.SetBitFieldValue(Hex(0))
        DevCommWrapper.IoUpdate()

        apiBase.all_sync_reg.SetBitFieldValue(Hex(1))
        DevCommWrapper.IoUpdate()

        apiBase.all_sync_reg.SetBitFieldValue(Hex(0))
        DevCommWrapper.IoUpdate()

    End Sub

    ''' <summary>
    ''' Same three-step pulse as the sync button, applied to the all-calibrate bit.
    ''' </summary>
    Private Sub btn_calAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_calAll.Click

        apiBase.all_calibrate_reg.SetBitFieldValue(Hex(0))
        DevCommWrapper.IoUpdate()

        apiBase.all_calibrate_reg.SetBitFieldValue(Hex(1))
        DevCommWrapper.IoUpdate()

        apiBase.all_calibrate_reg.SetBitFieldValue(Hex(0))
        DevCommWrapper.IoUpdate()
    End Sub

    Private Sub btn_read_all_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_read_all.Click
        ' The button label is restored as soon as ReadAllRegistersFromDUT returns.
        btn_read_all.Content = "READING..."
        btn_read_all.Foreground = Brushes.Gray
        DevCommWrapper.ReadAllRegistersFromDUT()
        btn_read_all.Content = "READ ALL"
        btn_read_all.Foreground = Brushes.Black
    End Sub

    Private Sub btn_load_all_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_load_all.Click
        DevCommWrapper.WriteAllRegistersToDUT()
    End Sub

    Private Sub btn_reg_map_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_reg_map.Click
        Dim _regmapwin = New RegisterMapWindow
        _regmapwin.Owner = Me
        _regmapwin.WindowStartupLocation = WindowStartupLocation.CenterOwner
        _openWin("Register Map", _regmapwin)
    End Sub

    Private Sub btn_ref_settings_Click(sender As Object, e As RoutedEventArgs) Handles btn_ref_settings.Click
        ' Passing Nothing means the shared _openWin only brings an already open window with this
        ' title forward. With no such window nothing opens.
        Dim _win As Window = Nothing

        _openWin("Reference Clock Inputs", _win)

    End Sub



    'CONTROL window
    Private Sub btn_control_settings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_control_settings.Click

        Dim _win As Window = Nothing
        _openWin("systemClockGlobal", _win)

    End Sub


    'STATUS Window
    Private Sub btn_status_settings_Click(sender As Object, e As RoutedEventArgs) Handles btn_status_settings.Click

        Dim _win As Window = Nothing
        _openWin("systemClockGlobal", _win)

    End Sub


    'Distribution Channel Window
    Private Sub btn_dist_settings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_dist_settings.Click
        Dim _win As Window = Nothing
        ' Takes the first behaviour attached to the button and sets its context parameter with the
        ' current _index. Slot 1 then opens or creates the distribution window.
        _container_bhvr(1) = System.Windows.Interactivity.Interaction.GetBehaviors(btn_dist_settings)(0)
        _container_bhvr(1).ContextParameter = "win_dist" & _index.ToString
        _openWin("Distribution " & _index.ToString, _win, 1)
    End Sub

    Private Sub btn_apll_settings_Click(sender As Object, e As RoutedEventArgs) Handles btn_apll_settings.Click
        Dim _win As Window = Nothing
        ' Same pattern as the distribution button, using slot 0 for the analog PLL window.
        _container_bhvr(0) = System.Windows.Interactivity.Interaction.GetBehaviors(btn_apll_settings)(0)
        _container_bhvr(0).ContextParameter = "win_apll" & _index.ToString
        _openWin("Analog PLL " & _index.ToString, _win, 0)
    End Sub
    Private Sub btn_mpins_settings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_mpins_settings.Click

        Dim _win As Window = Nothing
        _openWin("references", _win)

    End Sub

    Private Sub btn_irq_settings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_irq_settings.Click

        Dim _win As Window = Nothing
        _openWin("IRQ", _win)

    End Sub
    Private Sub btn_lf_settings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_lf_settings.Click

        Dim _win As Window = Nothing
        _openWin("Soft-Pin & EEPROM Programming", _win)

    End Sub

    ''' <summary>
    ''' Convert.ToInt16 maps Key False to 0, giving green "UNLOCK", and True to 1, giving red
    ''' "LOCK".
    ''' </summary>
    Private Sub tlockENGFormat()
        ' Toggle "tlockENG" button between Locked and Unlocked for safety.
        ' Locked = False, Unlocked = True
        Dim lockButtonText() = {"UNLOCK", "LOCK"}
        Dim lockButtonBrush() = {Brushes.Green, Brushes.Red}
        _lockState = Convert.ToInt16(DevCommWrapper.Key)
        tlockENG.Content = lockButtonText(_lockState)
        tlockENG.Foreground = lockButtonBrush(_lockState)
    End Sub
    Private Sub tlockENG_Click(sender As Object, e As RoutedEventArgs) Handles tlockENG.Click
        ' Inverts the cached _lockState rather than rereading Key, then redraws from the new Key.
        DevCommWrapper.Key = Not Convert.ToBoolean(_lockState)
        ' Display Proper Button Display
        Call tlockENGFormat()
    End Sub


    ''' <summary>
    ''' A window already open with this title replaces the argument; win is ByVal, so the swap stays
    ''' local. When no window matches, the passed window is shown. Nothing with no match does
    ''' nothing.
    ''' </summary>
    Public Shared Sub _openWin(ByVal sWinTitle As String, ByVal win As Window)
        ' First, lets check if the window is ALREADY open:
        If DevCommWrapper.IsWindowLoaded(sWinTitle) Then
            ' Loop through all opened windows by this application:
            For Each owin As Window In DevCommWrapper.OpenWindows
                If owin.Title = sWinTitle Then
                    ' Put win into owin's setup so that owin will be brought to the front.
                    win = owin
                    Exit For
                End If
            Next
        End If
        If Not win Is Nothing Then
            If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
            ' Window is still open, just bring it to the foreground.
            win.Show()
            win.BringIntoView()
            win.Focus()
        End If

    End Sub
    ''' <summary>
    ''' A title match is shown and the method returns at once. Otherwise the passed object is shown.
    ''' With neither, and _auto_close False, a fresh child window is created from behaviour slot i.
    ''' </summary>
    Public Sub _openWin(ByVal sWinTitle As String, ByVal win As Object, ByVal i As Integer)
        ' First, lets check if the window is ALREADY open:
        If DevCommWrapper.IsWindowLoaded(sWinTitle) Then
            ' Loop through all opened windows by this application:
            For Each owin As Window In DevCommWrapper.OpenWindows
                If owin.Title = sWinTitle Then
                    ' Put win into owin's setup so that owin will be brought to the front.
                    win = owin
                    ' If the window is minimized, we want to restore it
                    If owin.WindowState = WindowState.Minimized Then owin.WindowState = WindowState.Normal
                    owin.Show()
                    owin.BringIntoView()
                    owin.Focus()
                    Return
                End If
            Next
        End If
        If Not win Is Nothing Then
            If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
            ' Window is still open, just bring it to the foreground.
            win.Show()
            win.BringIntoView()
            win.Focus()
        Else
            If _auto_close = False Then
                Call _openChildWin(i)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Creates a window of the behaviour's WindowType with a view model chosen by ContextParameter.
    ''' It stores the window in the WithEvents field for slot i (0 analog PLL, 1 distribution, any
    ''' other value DPLL), so that window's Closed handler clears the slot.
    ''' </summary>
    Public Sub _openChildWin(ByVal i As Integer)
        _container_bhvr(i).ChildWindow = Activator.CreateInstance(_container_bhvr(i).WindowType)
        _container_bhvr(i).ChildWindow.SetValue(DataContextProperty, _container_bhvr(i).ViewModelProvider.GetViewModel(_container_bhvr(i).ContextParameter))
        If i = 0 Then
            _apll_win = _container_bhvr(i).ChildWindow
        ElseIf i = 1 Then
            _dist_win = _container_bhvr(i).ChildWindow
        Else
            _dpll_win = _container_bhvr(i).ChildWindow
        End If
        _container_bhvr(i).ChildWindow.Show()

        If _container_bhvr(i).ChildWindow.WindowState = WindowState.Normal Then
            _container_bhvr(i).ChildWindow.BringIntoView()

        End If
        _container_bhvr(i).ChildWindow.BringIntoView()
        _container_bhvr(i).ChildWindow.Focus()
    End Sub

    ''' <summary>
    ''' Closes the first open window whose title matches and returns True. It returns False when
    ''' none is open. No return type is declared, so the result is an Object holding a Boolean.
    ''' </summary>
    Public Shared Function _closeWin(ByVal sWinTitle As String)
        ' First, lets check if the window is ALREADY open:
        If DevCommWrapper.IsWindowLoaded(sWinTitle) Then
            ' Loop through all opened windows by this application:
            For Each owin As Window In DevCommWrapper.OpenWindows
                If owin.Title = sWinTitle Then
                    owin.Close()
                    Return True
                End If
            Next
        End If
        Return False
    End Function

#End Region

#Region "Frequency Limits Window"

    Private Sub tabFrequencyLimits_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tabFrequencyLimits.GotFocus
        ' Re-applies the style stored in Resources under DefaultStyleKey each time the tab gets
        ' focus.
        tabFrequencyLimits.SetValue(StyleProperty, Resources(DefaultStyleKey))
    End Sub

#End Region

    Private Sub initialize_bitfields()

    End Sub

    ''' <summary>
    ''' With _auto_close set, re-resolves the APLL, distribution and DPLL context parameters for the
    ''' current _index. Each child window still open is then closed and recreated at its old Left
    ''' and Top, so it shows the new channel's view model. The button is made non-focusable
    ''' afterwards.
    ''' </summary>
    Private Sub initialize_components(ByVal obj As Button)
        'CLOSE OPEN WINDOW, OPEN NEW WINDOW

        If _auto_close = True Then
            _container_bhvr(0) = System.Windows.Interactivity.Interaction.GetBehaviors(btn_apll_settings)(0)
            _container_bhvr(1) = System.Windows.Interactivity.Interaction.GetBehaviors(btn_dist_settings)(0)
            _container_bhvr(0).ContextParameter = "win_apll" & _index.ToString
            _container_bhvr(1).ContextParameter = "win_dist" & _index.ToString
            _container_bhvr(2).ContextParameter = "channel_" & _index.ToString & "_dpll_dpll_global_ch" & _index.ToString
            For i = 0 To 2
                If Not (_container_bhvr(i).ChildWindow Is Nothing) Then
                    Dim x1 As Double = _container_bhvr(i).ChildWindow.Left
                    Dim y1 As Double = _container_bhvr(i).ChildWindow.Top
                    _container_bhvr(i).ChildWindow.Close()
                    Call _openChildWin(i)
                    _container_bhvr(i).ChildWindow.Left = x1
                    _container_bhvr(i).ChildWindow.Top = y1
                End If
            Next

        End If

        'END CLOSE WINDOWS

        obj.Focusable = False

    End Sub

    Private Sub btn_chan_LostFocus(ByVal sender As Button, ByVal e As System.Windows.RoutedEventArgs) Handles btn_chan0.LostFocus, btn_chan1.LostFocus
        ' Undoes the Focusable = False set in initialize_components once the channel button loses
        ' focus.
        sender.Focusable = True
    End Sub
    Private Sub _dpll_win_Closed(sender As Object, e As EventArgs) Handles _dpll_win.Closed
        ' Clearing ChildWindow lets initialize_components skip closed windows instead of closing
        ' and reopening them.
        _container_bhvr(2).ChildWindow = Nothing
    End Sub
    Private Sub _apll_win_Closed(sender As Object, e As EventArgs) Handles _apll_win.Closed
        _container_bhvr(0).ChildWindow = Nothing
    End Sub
    Private Sub _dist_win_Closed(sender As Object, e As EventArgs) Handles _dist_win.Closed
        _container_bhvr(1).ChildWindow = Nothing
    End Sub


#Region "Sequence History"

    Private Sub cbx_history_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbx_history.Unchecked
        _useHistory = False
        top_level.Ch0.dpll.sdm.entryInput(top_level.Ch0.dpll.sdm.bitfield_to_divide())
        top_level.Ch0.dpll.sdm.net_io(0).Frequency(top_level.Ch0.dpll.sdm._frequency(0))
    End Sub

    ''' <summary>
    ''' Both history handlers set _useHistory first, then recompute the Ch0 SDM divide from the current
    ''' bitfields and push its frequency again.
    ''' </summary>
    Private Sub cbx_history_Checked(sender As Object, e As RoutedEventArgs) Handles cbx_history.Checked
        _useHistory = True
        top_level.Ch0.dpll.sdm.entryInput(top_level.Ch0.dpll.sdm.bitfield_to_divide())
        top_level.Ch0.dpll.sdm.net_io(0).Frequency(top_level.Ch0.dpll.sdm._frequency(0))
    End Sub

#End Region

#Region "Bitfield to value conversion"
    ''' <summary>
    ''' Reads the buffered SPI 4-wire bit; nonzero means 4-wire. The label changes only while the
    ''' protocol text is "SPI".
    ''' </summary>
    Private Sub spi_check()
        Dim spi_wire = DevCommWrapper.GetBitfieldValueBuffer(_spibfs(0)) <> 0

        'RATE LIMITER STUFF - this is the SPI 3-/4-Wire Status
        If protocol.Text = "SPI" Then
            If spi_wire Then
                mw.descript0.Text = "4-Wire"
            Else
                mw.descript0.Text = "3-Wire"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Free-run counts when either the control bit or the status bit is nonzero. In that case the
    ''' Channel 0 DPLL control block gets a power override and is drawn powered down.
    ''' </summary>
    Private Sub bitfield_to_freerun()
        Dim manual_free = DevCommWrapper.GetBitfieldValueBuffer(_freerunbfs(0)) <> 0
        Dim auto_free = DevCommWrapper.GetBitfieldValueBuffer(_freerunbfs(1)) <> 0
        Dim dpllfree = manual_free Or auto_free
        'RATE LIMITER STUFF - this is the DPLL0 Freerun Mode enable/disable bit
        top_level.Ch0.dpll.control._power_override = dpllfree
        top_level.Ch0.dpll.control.PowerState(Not dpllfree)
    End Sub
    ''' <summary>
    ''' Bit 4 must be set or the state is Unknown. Bits 0, 1 and 2 are then tested in that order,
    ''' with bit 3 adding "(Clamped)". For example, &amp;H19 gives "Freerun (Clamped)", &amp;H14
    ''' "Loop Switching", &amp;H10 "Active" and &amp;H0F "Unknown".
    ''' </summary>
    Private Function bitfield_to_dpll_state()
        Dim state As UInt16 = DevCommWrapper.GetBitfieldValueBuffer(_dpllstatebfs(0))
        If (state And &H10) = 0 Then Return "Unknown" 'bit 4: unknown
        If (state And &H1) Then Return If((state And &H8) <> 0, "Freerun (Clamped)", "Freerun")
        If (state And &H2) Then Return If((state And &H8) <> 0, "Holdover (Clamped)", "Holdover")
        If (state And &H4) Then Return "Loop Switching" 'bit 2
        Return If((state And &H8) <> 0, "Active (Clamped)", "Active") 'bit 3
    End Function

    ''' <summary>
    ''' Draws the free-run and DPLL-state displays from buffered values first, then links the
    ''' bitfields so that later register updates keep them current.
    ''' </summary>
    Public Overridable Sub initializeBFStates(Optional ByVal update As Boolean = False)

        Call bitfield_to_freerun()
        top_level.Ch0.dpll.dpll_state.Text = bitfield_to_dpll_state()

        Call associateBitfields()
    End Sub

    ''' <summary>
    ''' Replaces linkedBitfieldNames with the flattened names, so arrays of 2, 0, 1 and 1 names give
    ''' four. Every register is collected once per slice, so a register shared by two bitfields
    ''' appears twice.
    ''' Bitfield events stay off afterwards, and register events are turned on.
    ''' </summary>
    Protected Sub linkBitfields(ByVal nameGroups As Array)
        _ViewModelEventManager.BitFieldEventsEnabled = False
        linkedBitfieldNames = {}
        Dim nameIndex As UInt16 = 0
        For Each names As String() In nameGroups
            ' Grows the array by the group's length. An empty group adds no slots and no names.
            ReDim Preserve linkedBitfieldNames(linkedBitfieldNames.Length + names.Length - 1)
            For Each bf As String In names
                linkedBitfieldNames(nameIndex) = bf
                nameIndex += 1
            Next
        Next
        Dim bfs(linkedBitfieldNames.Length - 1) As BitField
        Dim regs() As DortaTor.Memory.Register = {}
        For i = 0 To linkedBitfieldNames.Length - 1 Step 1
            ' Each bitfield is looked up by name in the clock view model. Every slice's target
            ' register is collected, so that ViewModelEvent can watch those registers.
            bfs(i) = ClkViewModel.GetBitField(linkedBitfieldNames(i))
            For Each slice In bfs(i).Slices
                Dim reg As DortaTor.Memory.Register = slice.TargetBinding.Aggregate
                Dim slot = regs.Length
                ReDim Preserve regs(slot)
                regs(slot) = reg
            Next
        Next



        _ViewModelEventManager.regs = regs
        _ViewModelEventManager.RegisterUpdatedEventsEnabled = True
    End Sub

    Public Sub disassociateBitfields()
        ' Only stops register-update events. linkedBitfieldNames is kept, so _AfterReset still
        ' replays the names.
        _ViewModelEventManager.RegisterUpdatedEventsEnabled = False
    End Sub
    Private Sub associateBitfields()
        ' Links four groups in this order. In this class bitfield_changed_operations has no branch
        ' for the system-clock names, so their updates trigger no action here.
        Dim bfarray = {_freerunbfs, _dpllstatebfs, _sysclk_bfs, _spibfs}
        linkBitfields(bfarray)
    End Sub

    Protected Overridable Sub bitfield_changed_operations(ByVal name As String)

        ' Each check is independent, so a name found in several groups runs each matching update.
        If _freerunbfs.Contains(name) Then Call bitfield_to_freerun()
        If _dpllstatebfs.Contains(name) Then top_level.Ch0.dpll.dpll_state.Text = bitfield_to_dpll_state()
        If _spibfs.Contains(name) Then Call spi_check()
    End Sub

    ''' <summary>
    ''' Receives each register the ViewModelEvent reports and maps every slice back to its source
    ''' bitfield.
    ''' </summary>
    Private Sub _ViewModelEventManager_Register_Updated(reg As DortaTor.Memory.Register) Handles _ViewModelEventManager.Register_Updated
        For Each bs In reg.Slices
            Dim bf As BitField = bs.SourceBinding.Aggregate
            ' Only bitfields listed in linkedBitfieldNames trigger work; others in the same register are
            ' ignored.
            If linkedBitfieldNames.Contains(bf.Name) Then bitfield_changed_operations(bf.Name)
        Next

    End Sub

    ''' <summary>
    ''' Replays every tracked bitfield after a device reset. Does nothing until linkBitfields has
    ''' filled linkedBitfieldNames.
    ''' </summary>
    Public Shared Sub _AfterReset() Handles dcw.AfterReset
        For Each bf In mw.linkedBitfieldNames
            mw.bitfield_changed_operations(bf)
        Next
    End Sub


#End Region
    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        ' When the launch-wizard setting is on, the wizard opens through its button handler and
        ' the menu check is synced. The main window and then the wizard are activated, leaving the
        ' wizard in front.
        If My.Settings.lwiz = True Then
            Dim fakeArgs As New RoutedEventArgs()
            btn_wizard_Click(btn_wizard, fakeArgs)
            mnuLanchWiz.IsChecked = My.Settings.lwiz
            Activate()
            _wiz.Activate()
        Else
            ' Otherwise the wizard button flashes until the one-shot timer swaps in the solid
            ' animations after 6 seconds.
            Me.btn_wizard.BeginStoryboard(DirectCast(Me.Resources("flashAnimation"), Storyboard))
            Me.btn_wizard.BeginStoryboard(DirectCast(Me.Resources("flashAnimation_bb"), Storyboard))
            AddHandler dt.Tick, AddressOf dispatcherTimer_Tick
            dt.Interval = New TimeSpan(0, 0, 0, 6)
            dt.Start()
        End If

    End Sub

    Private Sub mnuInfoLicense_Click(sender As Object, e As RoutedEventArgs) Handles mnuLicense.Click
        ' Shown modally, so the main window waits until the license window closes.
        Dim licenseWnd As New wndLicense
        licenseWnd.ShowDialog()
    End Sub
End Class
