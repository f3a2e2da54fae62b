' Builds the chip's top-level view. It wires four expandable child levels for focus and collapse
' handling, registers buttons that open child windows by key, and binds die temperature and device
' name once SetManager supplies the manager. Expanding the input sources collapses both channels,
' and expanding a channel collapses all input sources, so the two groups are not open together.
' Frequency limits are passed down to each child level.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data
Imports System.Collections.Generic

Public Class level_top
    Inherits baseLevel
    Dim Manager As ChipManager

    Protected Children As New List(Of baseLevelExpanderUpdated)

    Public Sub New()

        '' This call is required by the designer.
        InitializeComponent()

        '' Add any initialization after the InitializeComponent() call.
        RenderView()

        ' records the extended level objects in a list so we can manage focus and collapsed states.
        For Each lvl As baseLevelExpanderUpdated In {sysclk, input_sources, Ch0, Ch1}
            ' Children is the set UpdateFocus walks, so only these four levels take part in focus
            ' tracking.
            Children.Add(lvl)
            AddHandler lvl.Clicked, AddressOf Child_Clicked
            AddHandler lvl.MouseLeftButtonDown, AddressOf Focus_Given
        Next

        ' These handlers are added after Child_Clicked, so a channel's Collapsed state has already
        ' toggled when Channel_Clicked tests Expanded.
        AddHandler Ch0.Clicked, AddressOf Channel_Clicked
        AddHandler Ch1.Clicked, AddressOf Channel_Clicked

        AddHandler input_sources.Expanding, AddressOf InputSource_Clicked
        input_sources.ParentLevel = sources_grid

        ' adds each button to the window dictionary controlled by baseLevel for later launch if clicked
        ChildWindowDictionary.add(btn_mpins, "mpins_mpins_top")
        ChildWindowDictionary.add(btn_temp_sensor, "temp_sensor_temp_sensor_top")
        ChildWindowDictionary.add(btn_irqs, "irqs_mask_irq_all")
        ' When digitized clocking is absent, the button gets no window key and is hidden rather
        ' than left inert.
        If Globals.HasDigitizedClocking Then
            ChildWindowDictionary.add(btn_dig_clk, "dclk_domain_dpll_digitized_clock_top")
        Else
            btn_dig_clk.Visibility = System.Windows.Visibility.Collapsed
        End If
        ChildWindowDictionary.add(btn_stability_comp, "sysclk_comp_sysclk_comp")
    End Sub

    Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        ' Manager is held as ChipManager, which the Temperature and DeviceName bindings below read
        ' from.
        Manager = mgmt

        ' binding for the Die Temperature 
        Dim die_TempBinding As New Binding("Temperature")
        die_TempBinding.Source = Manager
        die_temp.SetBinding(TextBlock.TextProperty, die_TempBinding)

        'device name binding
        Dim ChipBinding As New Binding("DeviceName")
        ChipBinding.Source = Manager
        ' The device name is read only once, while the temperature binding keeps its default mode
        ' and follows later changes.
        ChipBinding.Mode = BindingMode.OneTime
        Chip.SetBinding(HeaderedContentControl.HeaderProperty, ChipBinding)

        InitializeChildWindowBehavior()

    End Sub

    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        For Each lvl As baseLevel In {sysclk, input_sources, Ch0, Ch1}
            lvl.SetFrequencyLimits(limits)
        Next

    End Sub

    Private Sub btn_eeprom_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_eeprom_settings.Click
        Dim EEpromController As New frmEEPROM()
        MainWindow._openWin("EEPROM Controls", EEpromController)

    End Sub


    Public Sub Child_Clicked(ByRef sender As baseLevelExpanderUpdated)
        sender.Collapsed = Not sender.Collapsed
    End Sub

    Public Sub Channel_Clicked(ByRef sender As baseLevelExpanderUpdated)
        If sender.Expanded Then
            input_sources.Collapse_All()
        End If
    End Sub

    Public Sub InputSource_Clicked()
        Ch0.Collapsed = True
        Ch1.Collapsed = True
    End Sub

    Public Sub UpdateFocus(ByVal sender As baseLevelExpanderUpdated)
        ' If sender is one of Children, exactly that level gets focus. Any other sender clears
        ' focus on all four.
        For Each lvl As baseLevelExpanderUpdated In Children
            If lvl Is sender Then
                lvl.HasFocus = True
            Else
                lvl.HasFocus = False
            End If
        Next
    End Sub

    Protected Sub Focus_Given(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        UpdateFocus(sender)
    End Sub

End Class
