Imports Clock.Components.ViewModels
Imports DortaTor.Common
Imports Xunit

''' <summary>
''' 001 (AD9546) application level: the register order of a saved setup and the debug window's
''' register-write validation, the APLL/DISTRIBUTION window titles.
''' </summary>
Public Class AppTests

    <Fact>
    Public Sub SetupRegistersAreSortedByNumericAddress()
        ' DevCommWrapper sorts the register map before a .stp/.json save; addresses are unpadded hex.
        Dim map As New AD9546.RegisterMap
        map.Registers = {New AD9546.StpRegister With {.RegisterNumberHex = "3fff"},
                         New AD9546.StpRegister With {.RegisterNumberHex = "ff"},
                         New AD9546.StpRegister With {.RegisterNumberHex = "1000"},
                         New AD9546.StpRegister With {.RegisterNumberHex = "a"}}
        map.SortRegisters()
        Assert.Equal({"a", "ff", "1000", "3fff"}, map.Registers.Select(Function(r) r.RegisterNumberHex).ToArray())
    End Sub

    <Fact>
    Public Sub RegisterDataIsWrittenOnlyWhenValid()
        Dim reg As New DortaTor.Memory.Register("r", &HC, New BitVector(8, 0))
        Dim vm As New AD9546.RegisterDataValidationViewModel(New RegisterViewModel(reg), AD9546.RegisterDataValidationViewModel.RegisterDataTextFormat.Hex)

        vm.Data = "1FF"
        Assert.Equal("The value entered is too big!", vm.Item("Data"))
        Assert.False(vm.IsValid)
        Assert.Equal(0, CInt(reg.Data))

        vm.Data = "a5"
        Assert.Null(vm.Item("Data"))
        Assert.True(vm.IsValid)
        Assert.Equal(&HA5, CInt(reg.Data))
    End Sub

    <Fact>
    Public Sub ApllAndDistributionWindowsHaveTheTitleMainWindowSeeksBeforeOpeningAnother()
        ' MainWindow brings forward an open "Analog PLL N"/"Distribution N"; the window's title is its group's.
        Dim provider As Clock.Components.IViewModelProvider = New AD9546.Components.AD9546ClockViewModel({&H3001}, "serial_port_io_update_reg")
        Assert.Equal("Analog PLL 1", CType(provider.GetViewModel("win_apll1"), FunctionalDialogViewModel).Title)
        Assert.Equal("Distribution 0", CType(provider.GetViewModel("win_dist0"), FunctionalDialogViewModel).Title)
    End Sub
End Class
