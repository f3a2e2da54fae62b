''' <summary>
''' Wraps a clock evaluation device behind shared members that scripts and the main window call to
''' move register data between a cached register map and the hardware. The shared constructor builds
''' one component manager, looks up the serial-port bitfields, and creates the device and evaluation
''' objects that the other members reach through GetComponentManager and its clock view model.
''' Writes go through the view model's controller, with an IO update where a method asks for one,
''' and reads refresh the cache from the device. GetEngRegisters unlocks the key register at
''' KeyRegisterAddress before reading registers above that address, then restores the lock state it
''' found. Board events update the main window's protocol status, and register 0 is kept with its
''' upper four bits mirroring its lower four.
''' </summary>
Public Class DevCommWrapper

    ''' <summary>
    ''' Created once in the shared constructor; every other member reaches it through
    ''' GetComponentManager.
    ''' </summary>
    Private Shared ThisComponentManager As Components.AD9546ComponentManager

    ''' <summary>
    ''' Read only by SetBitfield: when True, each SetBitfield call ends with an IO update; when
    ''' False, the write waits for a later IoUpdate or another update call.
    ''' </summary>
    Public Shared _update As Boolean = False

    ' The following lines are required to connect to the evaluation board
    Private Shared DUT As DORMELIA.Evaluation.Clock.ClockDevice
    Private Shared DUT_I2CInfo As DORMELIA.Evaluation.Device.I2CDeviceInfo

    Private Shared DUT_SPIInfo As DORMELIA.Evaluation.Device.HscSpiDeviceInfo
    ''' <summary>
    ''' Declared WithEvents so the BoardChanged, BoardConnect and BoardDisconnect handlers below are
    ''' wired through their Handles clauses.
    ''' </summary>
    Public Shared WithEvents ClockEval As DORMELIA.Evaluation.Clock.ClockEval

    ''' <summary>
    ''' Reset calls its Reset so the memory map view is cleared along with the device.
    ''' </summary>
    Public Shared MemoryMapViewModel As DORMELIA.Evaluation.Clock.ViewModels.MemoryMapViewModel

    ''' <summary>
    ''' Wraps register 0 so Reg0_DataChanged runs whenever that register's data changes.
    ''' </summary>
    Private Shared WithEvents Reg0 As Clock.Components.ViewModels.RegisterViewModel
    ''' <summary>
    ''' Set while Reg0_DataChanged writes back to the register, so the change event it raises is
    ''' ignored instead of recursing.
    ''' </summary>
    Private Shared updating_reg0 As Boolean = False

    ''' <summary>
    ''' Runs once before any shared member is used, so everything below exists before the first
    ''' call. The order matters: the manager must exist before its bitfields can be looked up, and
    ''' the device needs both bus descriptions before ClockEval can wrap it.
    ''' </summary>
    Shared Sub New()
        ' Each array lists candidate bitfield names tried in order; the loops below stop at the
        ' first name found in the bitfield map.
        Dim LSBFirstStrings As String() = {"serial_port_spi_lsbfirst", "serial_port_spi_lsbfirst"}
        Dim FourWireStrings As String() = {"serial_port_spi_4wire", "serial_port_spi_4wire"}

        ' Passed to the component manager together with the IO update register name and the board
        ' name.
        Dim StatusRegisterAddresses As IEnumerable(Of Integer) = {12289, 12290, 12291, 12292, 12293, 12294, 12295, 12296, 12297, 12298, 12319, 12320, 12321, 12322, 12323, 12544, 12545, 12546, 12547, 12548, 12549, 12550, 12551, 12552, 12553, 12554, 12555, 12556, 12800, 12801, 12802, 12803, 12804, 12805, 12806, 12807, 12808, 12809, 12810, 12811, 12812}
        ThisComponentManager = New Components.AD9546ComponentManager(StatusRegisterAddresses, "serial_port_io_update_reg", {"AD9546 Evaluation Board"})
        With ThisComponentManager.ClockViewModel
            ' Create the ClockDevice for which serial communication is to be established.
            DUT_SPIInfo = New DORMELIA.Evaluation.Device.HscSpiDeviceInfo()
            ' If no candidate name matches, FirstOrDefault leaves the property as Nothing.
            For Each str As String In LSBFirstStrings
                DUT_SPIInfo.LSBFirstBF = .MemoryMap.BitFieldMap.MapItems.FirstOrDefault(Function(bf) bf.Name = str)
                If DUT_SPIInfo.LSBFirstBF IsNot Nothing Then
                    Exit For
                End If
            Next
            For Each str As String In FourWireStrings
                DUT_SPIInfo.SDOActiveBF = .MemoryMap.BitFieldMap.MapItems.FirstOrDefault(Function(bf) bf.Name = str)
                If DUT_SPIInfo.SDOActiveBF IsNot Nothing Then
                    Exit For
                End If
            Next
        End With
        ThisComponentManager.ClockViewModel.SpiProtocol.Settings.IsStandardized = True

        ' Lists the candidate I2C addresses for the device and fixes the bus at 400 kHz fast mode.
        DUT_I2CInfo = New DORMELIA.Evaluation.Device.I2CDeviceInfo({&H48, &H49, &H4A, &H4B}, DORMELIA.Evaluation.Device.Communication.I2CSpeed.FastMode400kHz)

        ' KeyRegisterAddress already holds its initial value here, because shared field
        ' initializers run before this constructor body.
        DUT = New DORMELIA.Evaluation.Clock.ClockDevice(ThisComponentManager, "AD9546", DUT_I2CInfo, DUT_SPIInfo, KeyRegisterAddress)
        ClockEval = New DORMELIA.Evaluation.Clock.ClockEval(ThisComponentManager, DUT)
        ' Register 0 is taken from the same view model the other members use, so its change events
        ' follow every write to that register.
        Reg0 = New Clock.Components.ViewModels.RegisterViewModel(ThisComponentManager.ClockViewModel.GetRegister(0))
        MemoryMapViewModel = New DORMELIA.Evaluation.Clock.ViewModels.MemoryMapViewModel(ThisComponentManager.ClockViewModel)
    End Sub

    'Added to retro fit older applications of this code that may use this property
    Public Shared ReadOnly Property ComponentManager As Clock.Components.ClockComponentManager
        Get
            ' Returns the instance created in the shared constructor, typed as the base
            ' ClockComponentManager.
            ThisComponentManager = GetComponentManager()
            Return ThisComponentManager
        End Get
    End Property

    Public Shared ReadOnly Property ClockViewModel() As Clock.Components.ViewModels.ClockViewModel
        Get
            Return ComponentManager.ClockViewModel
        End Get
    End Property

    Public Shared ReadOnly Property PeripheralManagerViewModel() As Clock.Components.ViewModels.PeripheralManagerViewModel
        Get
            Return ComponentManager.PeripheralManagerViewModel
        End Get
    End Property

    'Created to replace ComponentManager and ClockModel Shared properties
    Public Shared Function GetClockViewModel() As Clock.Components.ViewModels.ClockViewModel
        ' Preferred accessor; reads the manager field directly instead of going through the
        ' ComponentManager property.
        Return GetComponentManager().ClockViewModel
    End Function

    Public Shared Function GetPeripheralManagerViewModel() As Clock.Components.ViewModels.PeripheralManagerViewModel
        Return GetComponentManager().PeripheralManagerViewModel
    End Function

    Public Shared Function GetComponentManager() As Clock.Components.ClockComponentManager
        Return ThisComponentManager
    End Function

    Public Shared Sub DefaultValue(ByVal address As UInt16)
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel

        For Each reg In MemoryMapViewModel.NonDefaultRegisters

        Next
    End Sub

    ''' <summary>
    ''' Sets each named bitfield in the cache from its hex text, then writes the whole register map
    ''' in one batch. Returns False on any exception. Bitfields changed before the failure keep
    ''' their new cached values, but nothing is written to the device.
    ''' </summary>
    Public Shared Function LoadDeviceWithSelectedBitfields(ByVal ThisBitfieldSet() As StpBitfield) As Boolean
        'Loads a set of bitfields to the clock device.
        'Change log:
        'Version 1.x
        'Initial release.
        Try

            Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
            Dim bf As DortaTor.Memory.BitField
            For i As Long = LBound(ThisBitfieldSet) To UBound(ThisBitfieldSet)
                'Send register to the device
                bf = viewModel.GetBitField(ThisBitfieldSet(i).BitfieldName)
                ' The hex text is parsed to the bitfield's own length; for example, "1f" for a
                ' 5-bit field fills all five bits.
                bf.Data = DortaTor.Common.BitVector.Parse(ThisBitfieldSet(i).ValueHex, 16, bf.Length)
            Next
            ' All registers are written, not only those holding the changed bitfields, so the
            ' device ends up matching the whole cache.
            viewModel.Controller.WriteRegisters(viewModel.RegisterMap.AllRegisters)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing on success or the exception message on failure. Each entry's hex address
    ''' picks a register, which is written as soon as it is set. For example, RegisterNumberHex
    ''' "10a" selects register 266.
    ''' </summary>
    Public Shared Function LoadDeviceWithRegisterMap(ByVal ThisRegisterMap As RegisterMap) As String
        'Accepts a loaded register map (about 40-60 registers). The registers are written to the device. 
        'Change log
        'Version 1.x          
        'Initial release.
        Try
            Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
            Dim r As DortaTor.Memory.Register
            Dim r_addr As Integer
            For i As Long = LBound(ThisRegisterMap.Registers) To UBound(ThisRegisterMap.Registers)
                Try
                    r_addr = Convert.ToInt32(ThisRegisterMap.Registers(i).RegisterNumberHex, 16)
                    r = viewModel.GetRegister(r_addr)
                    'Send register to the device
                    r.Data = DortaTor.Common.BitVector.Parse(ThisRegisterMap.Registers(i).ValueHex, 16, r.Length)
                    ' An InvalidOperationException for one entry skips only that entry and the
                    ' loop continues. Any other exception ends the whole method with its message.
                    viewModel.Controller.WriteRegister(r)
                Catch ex As InvalidOperationException

                End Try
            Next
            ' After the per-register writes, registers the cache marks as updated are written
            ' again as a batch.
            viewModel.Controller.WriteRegisters(viewModel.RegisterMap.UpdatedRegisters)
            Return Nothing 'If LoadDeviceWithRegisterMap returns Nothing then it is good, else it failed and the Message should be recorded in the *.scrxml file
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' The IO update comes before the read, so the values read back are those in effect after it.
    ''' </summary>
    Public Shared Sub SynchronizeDeviceToCache()
        'Reads the register map from the device to the register map (cache).
        'Change log
        'Version 1.x

        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetClockViewModel()
        viewModel.Controller.PerformIOUpdate()
        viewModel.Controller.ReadRegisters(viewModel.RegisterMap.AllRegisters)
    End Sub

    ''' <summary>
    ''' Writes every cached register first, then issues the IO update so it acts on the values just
    ''' written.
    ''' </summary>
    Public Shared Sub SynchronizeDeviceFromCache()
        'Writes the register map from the register map (cache) to the device.
        'Change log
        'Version 1.x

        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetClockViewModel()
        viewModel.Controller.WriteRegisters(viewModel.RegisterMap.AllRegisters)
        viewModel.Controller.PerformIOUpdate()
    End Sub

    ''' <summary>
    ''' Reads the whole device into the cache, then rebuilds the caller's array with exactly one
    ''' entry per register, so any earlier contents are replaced.
    ''' </summary>
    Public Shared Function GetRegisterMapFromDevice(ByRef ThisRegisterMap As RegisterMap) As String
        'Populates the registermap structure with the registers including non-default values.
        'Change log
        'Version 1.x       
        'Initial release.
        Try

            Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
            ' Synchronize device
            SynchronizeDeviceToCache()
            ' Sized to the register count; for example, 50 registers give indexes 0 through 49.
            ReDim ThisRegisterMap.Registers(viewModel.RegisterMap.AllRegisters.Count - 1)
            Dim r As DortaTor.Common.IRegister
            For i As Long = 0 To viewModel.RegisterMap.AllRegisters.Count - 1
                r = viewModel.RegisterMap.AllRegisters.ElementAt(CInt(i))
                With ThisRegisterMap.Registers(i)
                    ' The address becomes lowercase hex text without a prefix; for example,
                    ' address 266 becomes "10a".
                    .RegisterNumberHex = LCase(r.Address.ToString("X"))
                End With
                ThisRegisterMap.Registers(i).ValueHex = r.Data.ToString
                ' ValueDec is parsed from the same text as base 16, so that text must be hex that
                ' fits an Int16. If it does not, the exception ends the loop and its message is
                ' returned.
                ThisRegisterMap.Registers(i).ValueDec = Convert.ToInt16(ThisRegisterMap.Registers(i).ValueHex, 16)
            Next
            ' Sorting by address lets a later LoadDeviceWithRegisterMap replay the entries in
            ' address order.
            ThisRegisterMap.SortRegisters() 'Make sure the registers are in order so that they may be read back the same way

            Return Nothing 'If GetRegisterMapFromDevice returns Nothing then it is good, else it failed and the Message should be recorded in the *.scrxml file
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Like GetRegisterMapFromDevice, but keeps only registers whose data differs from their
    ''' default, plus the key register in every case. The array grows one entry at a time, and j
    ''' counts the entries kept.
    ''' </summary>
    Public Shared Function GetNonDefaultRegisterMapFromDevice(ByRef ThisRegisterMap As RegisterMap) As String
        'Only the registers that are non-default are placed into the register map structure (not default values).
        'Change log
        'Version 1.x       
        'Initial release.
        Try

            Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel

            If Not Key Then
            End If

            ' Reads the device directly without SynchronizeDeviceToCache. An IO update follows
            ' only when the controller does not perform IO updates automatically.
            viewModel.Controller.ReadRegisters(viewModel.RegisterMap.AllRegisters)

            If Not (viewModel.Controller.IsAutoIOUpdateEnabled) Then
                'because the host controls the IO update through software
                viewModel.Controller.PerformIOUpdate()
            End If

            Dim r As DortaTor.Common.IRegister
            Dim defaultData As DortaTor.Common.BitVector
            Dim j = 0

            For i As Long = 0 To viewModel.RegisterMap.AllRegisters.Count - 1
                r = viewModel.RegisterMap.AllRegisters.ElementAt(CInt(i))
                'grab the default value from the register
                defaultData = DORMELIA.Evaluation.Common.RegisterExtensions.GetDefaultData(ClockViewModel.GetRegister(r.Address))
                ' The key register is kept even when it holds its default value, so a saved map
                ' always carries the lock state. For example, a register whose data equals its
                ' default is dropped unless its address is KeyRegisterAddress.
                If r.Data <> defaultData Or r.Address = KeyRegisterAddress Then
                    'Register does not hold its default value

                    ReDim Preserve ThisRegisterMap.Registers(j)
                    ' The first ReDim Preserve, with j equal to 0, cuts any earlier array down to
                    ' one element, so stale entries from a previous call do not survive.
                    With ThisRegisterMap.Registers(j)
                        .RegisterNumberHex = LCase(r.Address.ToString("X"))
                    End With
                    ThisRegisterMap.Registers(j).ValueHex = r.Data.ToString
                    ThisRegisterMap.Registers(j).ValueDec = Convert.ToInt16(ThisRegisterMap.Registers(j).ValueHex, 16)
                    j += 1

                End If

            Next
            ThisRegisterMap.SortRegisters() 'Make sure the registers are in order so that they may be read back the same way

            Return Nothing 'If GetRegisterMapFromDevice returns Nothing then it is good, else it failed and the Message should be recorded in the *.scrxml file
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    Public Shared Sub SelectHardwareWindow()
        ' Opens device communication window
        GetComponentManager().ShowPeripheralManagerWindow()
    End Sub

    ''' <summary>
    ''' Sets whether the command controller runs. Reset checks this flag to decide whether to read
    ''' the status registers itself.
    ''' </summary>
    Public Shared Sub SetPollingEnabled(ByVal Status As Boolean)
        ' True turns polling on and false turns it off
        GetComponentManager().CommandController.IsEnabled = Status
    End Sub

    ''' <summary>
    ''' The Long value is assigned to ExecutionInterval as is; PollingIntervalTime sets the same
    ''' value through CInt.
    ''' </summary>
    Public Shared Sub PollingInterval(ByVal IntervalInMilliseconds As Long)
        ' Sets the polling interval in ms
        GetComponentManager().CommandController.ExecutionInterval = IntervalInMilliseconds
    End Sub

    Public Shared Sub SetBitfield(ByVal BFname As String, ByVal BitfieldValueHex As String)
        SetBitfield(GetComponentManager().ClockViewModel, BFname, BitfieldValueHex)
    End Sub

    ''' <summary>
    ''' Writes only the one bitfield to the device. The IO update runs only when _update is True.
    ''' </summary>
    Public Shared Sub SetBitfield(ByVal ThisViewModel As Clock.Components.ViewModels.ClockViewModel, ByVal BitfieldName As String, ByVal BitfieldValueHex As String)
        ' Get bitfield object
        Dim bf As DortaTor.Memory.BitField = Nothing
        bf = ThisViewModel.GetBitField(BitfieldName)
        ' Set bitfield object value
        bf.Data = DortaTor.Common.BitVector.Parse(BitfieldValueHex, 16, bf.Length)
        ThisViewModel.Controller.WriteBitField(bf)
        If _update = True Then
            ThisViewModel.Controller.PerformIOUpdate()
        End If
    End Sub

    Public Shared Sub IoUpdate()
        GetComponentManager().ClockViewModel.Controller.PerformIOUpdate()
    End Sub

    ''' <summary>
    ''' Both overloads return the cached value without reading the device. Any failure, such as an
    ''' unknown name, returns 0, so a return of 0 can mean either a real zero or an error.
    ''' </summary>
    Public Shared Function GetBitfieldValueBuffer(ByVal BitfieldName As String) As Long
        Return GetBitfieldValueBuffer(GetClockViewModel(), BitfieldName)
    End Function

    Public Shared Function GetBitfieldValueBuffer(ByVal ThisViewModel As Clock.Components.ViewModels.ClockViewModel, ByVal BitfieldName As String) As Long
        Try
            Return CType(ThisViewModel.GetBitField(BitfieldName).Data, Long)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetBitfieldValueBuffer, this reads the bitfield from the device before returning it.
    ''' On failure it shows a message box naming the bitfield and returns 0.
    ''' </summary>
    Public Shared Function GetBitfieldValueInDec(ByVal ThisViewModel As Clock.Components.ViewModels.ClockViewModel, ByVal BitfieldName As String) As Long
        Try
            Dim bf As DortaTor.Memory.BitField = Nothing

            bf = ThisViewModel.GetBitField(BitfieldName)
            ThisViewModel.Controller.ReadBitField(bf)
            Return CType(bf.Data, Long)

        Catch ex As Exception
            Dim strError As String = "An error occured while trying to read the following bitfield:" & vbCrLf & vbCrLf & BitfieldName
            MsgBox(strError, MsgBoxStyle.Exclamation, "Error Occurred")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Raised at the start and end of Reset, so subscribers can act around the device reset.
    ''' </summary>
    Public Shared Event BeforeReset()
    Public Shared Event AfterReset()

    ''' <summary>
    ''' Resets the device and the memory map view. If the board is still connected, it redetects the
    ''' serial protocol and retests communication, then reruns the connect handler so the status bar
    ''' shows the new result.
    ''' </summary>
    Public Shared Sub Reset()
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
        ' Reset the device.
        RaiseEvent BeforeReset()
        viewModel.Controller.Reset()
        MemoryMapViewModel.Reset()
        ' Rerunning the connect handler here is guarded by this check, because that handler reads
        ' Hardware without checking it for Nothing.
        If ClockEval.Hardware Is Nothing = False AndAlso ClockEval.Hardware.IsConnected Then
            ' Re-initialize if the board is connected
            ClockEval.ClockDevice.DetectSerialProtocol()
            ClockEval.ClockDevice.TestSerialCommunication()
            _ClockEval_BoardConnect(ClockEval, New EventArgs())
        End If

        ' When the command controller is disabled, nothing else refreshes the status registers, so
        ' one IO update and one status read are done here.
        If Not GetComponentManager().CommandController.IsEnabled Then
            ThisComponentManager.ClockViewModel.Controller.PerformIOUpdate()
            viewModel.RegisterMap.ReadStatusRegistersCommand.Execute(Nothing)

        End If
        RaiseEvent AfterReset()
    End Sub

    Public Shared Sub Sync()
        GetComponentManager().ClockViewModel.Controller.Sync()
    End Sub

    ''' <summary>
    ''' The getter compares only the cached key register with 249 and does not read the device;
    ''' IsKeyUnlocked reads the device first. The setter writes 249 for True or 0 for False and then
    ''' issues an IO update.
    ''' </summary>
    Public Shared Property Key() As Boolean
        Get
            Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
            Dim reg As DortaTor.Common.IRegister = viewModel.GetRegister(KeyRegisterAddress)
            If reg.Data = CType(249, DortaTor.Common.BitVector) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
            Dim reg As DortaTor.Common.IRegister = viewModel.GetRegister(KeyRegisterAddress)
            If value Then
                reg.Data = CType(249, DortaTor.Common.BitVector)
            Else
                reg.Data = CType(0, DortaTor.Common.BitVector)
            End If
            viewModel.Controller.WriteRegister(reg)
            viewModel.Controller.PerformIOUpdate()
        End Set
    End Property
    Private Shared _keyreg As Integer = 16383
    ''' <summary>
    ''' Registers above this address are read by GetEngRegisters only after unlocking.
    ''' WriteAllRegistersToDUT uses the same address to decide which registers to write one at a
    ''' time.
    ''' </summary>
    Public Shared Property KeyRegisterAddress() As Integer
        Get
            Return _keyreg
        End Get
        Set(value As Integer)
            _keyreg = value
        End Set
    End Property

    Public Shared Sub ShowSubWindows()
        GetComponentManager().ClockViewModel.AreChildViewsEnabled = True
    End Sub

    Public Shared Sub HideSubWindows()
        GetComponentManager().ClockViewModel.AreChildViewsEnabled = False
    End Sub

    ''' <summary>
    ''' Reads every register into the cache with no IO update and no unlock step, unlike
    ''' SynchronizeDeviceToCache and GetEngRegisters.
    ''' </summary>
    Public Shared Sub ReadAllRegistersFromDUT()
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
        viewModel.Controller.ReadRegisters(viewModel.RegisterMap.AllRegisters)
    End Sub

    ''' <summary>
    ''' The key state is read from the device before GetEngRegisters, which restores that state when
    ''' it finishes.
    ''' </summary>
    Public Shared Sub WriteAllRegistersToDUT()
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel

        Dim _locked As Boolean = IsKeyUnlocked()

        GetEngRegisters()

        ' When IsKeyUnlocked returned True, only registers at or below KeyRegisterAddress are
        ' written, one at a time, key register included. Otherwise every cached register is
        ' written in one batch.
        If _locked Then
            For Each reg In viewModel.RegisterMap.AllRegisters
                If reg.Address <= KeyRegisterAddress Then
                    viewModel.Controller.WriteRegister(reg)
                End If
            Next
        Else
            viewModel.Controller.WriteRegisters(viewModel.RegisterMap.AllRegisters)
        End If

    End Sub

    ''' <summary>
    ''' Saves the key state read from the device, unlocks, reads every register above
    ''' KeyRegisterAddress, then locks again only if the key was not unlocked before. For example,
    ''' if the key reads 0, the method unlocks, reads, and writes 0 back; if it reads 249, it stays
    ''' unlocked.
    ''' </summary>
    Public Shared Sub GetEngRegisters()
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
        Dim _locked As Boolean = IsKeyUnlocked()
        UnlockKey()
        For Each reg In viewModel.RegisterMap.AllRegisters
            If reg.Address > KeyRegisterAddress Then
                viewModel.Controller.ReadRegister(reg)
            End If
        Next
        If Not _locked Then
            LockKey()
        End If
    End Sub

    ''' <summary>
    ''' Reads the key register from the device, so the cache is refreshed, and returns True only
    ''' when its data equals 249.
    ''' </summary>
    Public Shared Function IsKeyUnlocked() As Boolean
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
        Dim reg As DortaTor.Common.IRegister = viewModel.GetRegister(KeyRegisterAddress)
        viewModel.Controller.ReadRegister(reg)

        If reg.Data = CType(249, DortaTor.Common.BitVector) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes 249 to the key register and issues an IO update, after which IsKeyUnlocked returns
    ''' True.
    ''' </summary>
    Public Shared Sub UnlockKey()
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
        Dim reg As DortaTor.Common.IRegister = viewModel.GetRegister(KeyRegisterAddress)
        reg.Data = CType(249, DortaTor.Common.BitVector)
        viewModel.Controller.WriteRegister(reg)
        viewModel.Controller.PerformIOUpdate()
    End Sub

    ''' <summary>
    ''' Writes 0 to the key register and issues an IO update, after which IsKeyUnlocked returns
    ''' False.
    ''' </summary>
    Public Shared Sub LockKey()
        Dim viewModel As Clock.Components.ViewModels.ClockViewModel = GetComponentManager().ClockViewModel
        Dim reg As DortaTor.Common.IRegister = viewModel.GetRegister(KeyRegisterAddress)
        reg.Data = CType(0, DortaTor.Common.BitVector)
        viewModel.Controller.WriteRegister(reg)
        viewModel.Controller.PerformIOUpdate()
    End Sub

    ''' <summary>
    ''' Untyped, so it gets and sets Object; the setter converts with CInt, and a value outside the
    ''' Integer range throws.
    ''' </summary>
    Public Shared Property PollingIntervalTime
        Get
            Return GetComponentManager().CommandController.ExecutionInterval
        End Get
        Set(ByVal value)
            GetComponentManager().CommandController.ExecutionInterval = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Names are compared in upper case, so the match ignores case. Every open form is checked with
    ''' no early exit.
    ''' </summary>
    Public Shared Function IsFormLoaded(ByVal formName As String) As Boolean
        Dim IsLoaded As Boolean = False
        For Each frm In System.Windows.Forms.Application.OpenForms
            If CType(frm, System.Windows.Forms.Form).Name.ToUpper = formName.ToUpper Then
                IsLoaded = True
            End If
        Next
        Return IsLoaded
    End Function

    ''' <summary>
    ''' A window matches by its Name or its Title, ignoring case, and the scan stops at the first
    ''' match.
    ''' </summary>
    Public Shared Function IsWindowLoaded(ByVal window As String) As Boolean
        Dim IsLoaded As Boolean = False
        For Each win As System.Windows.Window In System.Windows.Application.Current.Windows
            If win.Name.ToUpper = window.ToUpper Then
                IsLoaded = True
                Exit For
            ElseIf win.Title.ToUpper = window.ToUpper Then
                IsLoaded = True
                Exit For
            End If
        Next
        Return IsLoaded
    End Function

    Public Shared ReadOnly Property OpenForms As System.Windows.Forms.FormCollection
        Get
            Return System.Windows.Forms.Application.OpenForms
        End Get
    End Property

    Public Shared ReadOnly Property OpenWindows As System.Windows.WindowCollection
        Get
            Return System.Windows.Application.Current.Windows
        End Get
    End Property

    ''' <summary>
    ''' Closes only the first form whose name matches. Leaving right after Close keeps the loop from
    ''' continuing over a collection that closing can change.
    ''' </summary>
    Public Shared Sub CloseForm(ByVal FormName As String)
        For Each frm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
            If frm.Name.ToUpper = FormName.ToUpper Then
                frm.Close()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when a window with a matching name was found and closed, and False when none
    ''' matched. Titles are not compared here.
    ''' </summary>
    Public Shared Function CloseWindow(ByVal WindowName As String) As Boolean
        Dim Success As Boolean = False
        For Each win As System.Windows.Window In System.Windows.Application.Current.Windows
            If win.Name.ToUpper = WindowName.ToUpper Then
                win.Close()
                Success = True
                Exit For
            End If
        Next
        Return Success
    End Function
#Region "CONNECTION ROUTINES"

    ''' <summary>
    ''' Refreshes the main window's status bar for the current board; this handler requires
    ''' MainWindow.mw to be set. When the protocol is detected and verified, it shows the protocol
    ''' and bus details in green; otherwise it shows a jumper hint in red.
    ''' </summary>
    Private Shared Sub _ClockEval_BoardChanged(sender As Object, e As System.EventArgs) Handles ClockEval.BoardChanged
        Dim ClockEval As DORMELIA.Evaluation.Clock.ClockEval = DirectCast(sender, DORMELIA.Evaluation.Clock.ClockEval)

        If ClockEval.Hardware IsNot Nothing AndAlso Not ClockEval.Hardware Is Nothing Then
            Dim HwInfo As DortaTor.Hardware.IHardwareInfo = ClockEval.Hardware.HardwareInfo
            Dim device As DORMELIA.Evaluation.Clock.ClockDevice = ClockEval.ClockDevice

            Dim Description As String = HwInfo.Description
            If Description = "" Then
            End If

            ' The tooltip shows the hardware instance and serial number on two lines.
            MainWindow.mw.PeripheralStatus.ToolTip = String.Format("Instance:  {0}{2}Serial Number:  {1}", ClockEval.Hardware.Instance, ClockEval.Hardware.SerialNumber, vbCrLf)
            MainWindow.mw.spacer.Text = "|"
            MainWindow.mw.spProtocol.Visibility = Windows.Visibility.Visible
            If device.SerialBusTester.ProtocolDetected AndAlso device.SerialBusTester.CommunicationVerified Then
                If device.SerialBusTester.Protocol = Clock.Components.RegisterProtocolIndicators.I2C Then
                    ' The I2C address is shown in hex; for example, address 74 appears as "@
                    ' 0x4A".
                    MainWindow.mw.protocol.Text = device.SerialBusTester.Protocol.ToString() & " @ 0x" & Hex(device.SerialBusTester.i2cSlaveAddress)
                    ' Any I2C speed other than 400 kHz fast mode is shown as "100 kHz".
                    If ClockViewModel.I2CProtocol.Settings.I2CSpeed = DortaTor.Hardware.Protocols.I2C.I2CSpeed.FastMode400kHz Then
                        MainWindow.mw.descript0.Text = "400 kHz"
                    Else
                        MainWindow.mw.descript0.Text = "100 kHz"
                    End If
                Else
                    MainWindow.mw.protocol.Text = device.SerialBusTester.Protocol.ToString.ToUpper()
                    ' Any SPI connection other than four-wire is shown as "3-Wire".
                    If ClockViewModel.SpiProtocol.Settings.Connection = DortaTor.Hardware.Protocols.Spi.SpiConnection.FourWire Then
                        MainWindow.mw.descript0.Text = "4-Wire"
                    Else
                        MainWindow.mw.descript0.Text = "3-Wire"
                    End If
                End If
                MainWindow.mw.protocol.Foreground = System.Windows.Media.Brushes.Green
                MainWindow.mw.descript0.Foreground = System.Windows.Media.Brushes.Green
                MainWindow.mw.spacer.Foreground = System.Windows.Media.Brushes.Green
            Else
                MainWindow.mw.protocol.Text = "Please check EVB jumpers"
                MainWindow.mw.descript0.Text = ""
                MainWindow.mw.protocol.Foreground = System.Windows.Media.Brushes.Red
                MainWindow.mw.descript0.Foreground = System.Windows.Media.Brushes.Red
                MainWindow.mw.spacer.Foreground = System.Windows.Media.Brushes.Red
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same status bar update as the BoardChanged handler, but reads Hardware without a
    ''' Nothing check. It is raised on connect and also called by Reset after Reset has checked the
    ''' connection.
    ''' </summary>
    Private Shared Sub _ClockEval_BoardConnect(sender As Object, e As System.EventArgs) Handles ClockEval.BoardConnect
        Dim ClockEval As DORMELIA.Evaluation.Clock.ClockEval = DirectCast(sender, DORMELIA.Evaluation.Clock.ClockEval)
        Dim HwInfo As DortaTor.Hardware.IHardwareInfo = ClockEval.Hardware.HardwareInfo
        Dim device As DORMELIA.Evaluation.Clock.ClockDevice = ClockEval.ClockDevice

        Dim Description As String = HwInfo.Description
        If Description = "" Then
        End If

        MainWindow.mw.PeripheralStatus.ToolTip = String.Format("Instance:  {0}{2}Serial Number:  {1}", ClockEval.Hardware.Instance, ClockEval.Hardware.SerialNumber, vbCrLf)
        MainWindow.mw.spacer.Text = "|"
        MainWindow.mw.spProtocol.Visibility = Windows.Visibility.Visible
        If device.SerialBusTester.ProtocolDetected AndAlso device.SerialBusTester.CommunicationVerified Then
            If device.SerialBusTester.Protocol = Clock.Components.RegisterProtocolIndicators.I2C Then
                MainWindow.mw.protocol.Text = device.SerialBusTester.Protocol.ToString().ToUpper() & " @ 0x" & Hex(device.SerialBusTester.i2cSlaveAddress)
                If ClockViewModel.I2CProtocol.Settings.I2CSpeed = DortaTor.Hardware.Protocols.I2C.I2CSpeed.FastMode400kHz Then
                    MainWindow.mw.descript0.Text = "400 kHz"
                Else
                    MainWindow.mw.descript0.Text = "100 kHz"
                End If
            Else
                MainWindow.mw.protocol.Text = device.SerialBusTester.Protocol.ToString.ToUpper()
                If ClockViewModel.SpiProtocol.Settings.Connection = DortaTor.Hardware.Protocols.Spi.SpiConnection.FourWire Then
                    MainWindow.mw.descript0.Text = "4-Wire"
                Else
                    MainWindow.mw.descript0.Text = "3-Wire"
                End If
            End If
            MainWindow.mw.protocol.Foreground = System.Windows.Media.Brushes.Green
            MainWindow.mw.descript0.Foreground = System.Windows.Media.Brushes.Green
            MainWindow.mw.spacer.Foreground = System.Windows.Media.Brushes.Green
        Else
            MainWindow.mw.protocol.Text = "Please check EVB jumpers"
            MainWindow.mw.descript0.Text = ""
            MainWindow.mw.protocol.Foreground = System.Windows.Media.Brushes.Red
            MainWindow.mw.descript0.Foreground = System.Windows.Media.Brushes.Red
            MainWindow.mw.spacer.Foreground = System.Windows.Media.Brushes.Red
        End If
    End Sub

    ''' <summary>
    ''' Clears and hides the protocol status. The colours are set to red, so the status text appears
    ''' red until a connect handler sets new colours.
    ''' </summary>
    Private Shared Sub _ClockEval_BoardDisconnect(sender As Object, e As System.EventArgs) Handles ClockEval.BoardDisconnect
        Dim ClockEval As DORMELIA.Evaluation.Clock.ClockEval = DirectCast(sender, DORMELIA.Evaluation.Clock.ClockEval)

        MainWindow.mw.PeripheralStatus.ToolTip = Nothing
        MainWindow.mw.spProtocol.Visibility = Windows.Visibility.Hidden
        MainWindow.mw.spacer.Text = ""
        MainWindow.mw.protocol.Text = ""
        MainWindow.mw.descript0.Text = ""

        MainWindow.mw.protocol.Foreground = System.Windows.Media.Brushes.Red
        MainWindow.mw.descript0.Foreground = System.Windows.Media.Brushes.Red
        MainWindow.mw.spacer.Foreground = System.Windows.Media.Brushes.Red
    End Sub
#End Region

#Region "Register"
    ''' <summary>
    ''' Copies bits 0 to 3 into bits 7 to 4 in mirrored order. For example, a low nibble of 0101
    ''' (data 0x05) becomes 0xA5, because bit 7 takes bit 0, bit 6 takes bit 1, bit 5 takes bit 2
    ''' and bit 4 takes bit 3.
    ''' </summary>
    Private Shared Sub Reg0_DataChanged(sender As Object, e As System.EventArgs) Handles Reg0.DataChanged
        If Not updating_reg0 Then
            Dim vm As Clock.Components.ViewModels.RegisterViewModel = TryCast(sender, Clock.Components.ViewModels.RegisterViewModel)
            Dim bv As New DortaTor.Common.BitVector(vm.Data)

            bv(7) = bv(0)
            bv(6) = bv(1)
            bv(5) = bv(2)
            bv(4) = bv(3)

            ' Writing vm.Data raises DataChanged again, and the flag makes that nested call do
            ' nothing.
            updating_reg0 = True
            vm.Data = bv
            updating_reg0 = False
        End If
    End Sub
#End Region

End Class
