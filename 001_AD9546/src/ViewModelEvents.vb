''' <summary>
''' Relays notifications from a clock view model to four events of its own, so subscribers attach
''' here once instead of to every bitfield, every register and the controller. The constructor
''' stores the view model and then turns on all three handler groups through their properties. Each
''' property setter attaches or detaches its handlers and then records the flag. The two data-change
''' relays carry a reentrancy guard, and the read/write relays look up the register by address in
''' the view model before raising.
''' </summary>
Public Class ViewModelEvents
    Private _ClockViewModel As Clock.Components.ViewModels.ClockViewModel = Nothing
    Private _BitField_Events_Enabled = False
    Private _RegisterIO_Events_Enabled = False
    Private _Register_Events_Enabled = False
    ''' <summary>
    ''' Each guard is True only while its matching event is being raised, so a DataChanged that
    ''' fires from inside a subscriber is dropped, not queued.
    ''' </summary>
    Private _bInhibitBitFieldEvents = False
    Private _bInhibitRegisterEvents = False
    '*********************************************************************************
    'New 1.3 Events
    Public Event BitField_DataChanged(ByVal BitField As DortaTor.Memory.BitField)
    Public Event Register_Write(ByVal Register As DortaTor.Memory.Register)
    Public Event Register_Read(ByVal Register As DortaTor.Memory.Register)
    Public Event Register_DataChanged(ByVal Register As DortaTor.Memory.Register)
    '*********************************************************************************
    Public Sub New(ViewModel As Clock.Components.ViewModels.ClockViewModel)
        ' This must be assigned before the property setters below run, because they enumerate this
        ' view model's memory map and controller.
        _ClockViewModel = ViewModel


        BitFieldEventsEnabled = True
        RegisterEventsEnabled = True
        RegisterIOEventsEnabled = True

    End Sub

    Public Property BitFieldEventsEnabled As Boolean
        Get
            Return _BitField_Events_Enabled
        End Get
        Set(value As Boolean)
            ' Handlers go only onto the bitfields that MapItems yields at the moment of the call.
            If value = True Then
                _Add_BitField_Events()
            Else
                _Remove_BitField_Events()
            End If
            ' The flag is written after the attach or detach, so the getter returns the last value
            ' set.
            _BitField_Events_Enabled = value
        End Set
    End Property

    Public Property RegisterIOEventsEnabled As Boolean
        Get
            Return _RegisterIO_Events_Enabled
        End Get
        Set(value As Boolean)
            If value = True Then
                _Add_RegisterIO_Events()
            Else
                _Remove_RegisterIO_Events()
            End If
            _RegisterIO_Events_Enabled = value
        End Set
    End Property

    Public Property RegisterEventsEnabled As Boolean
        Get
            Return _Register_Events_Enabled
        End Get
        Set(value As Boolean)
            If value = True Then
                _Add_Register_Events()
            Else
                _Remove_Register_Events()
            End If
            _Register_Events_Enabled = value
        End Set
    End Property
    '*********************************************************************************
    Private Sub _BitField_DataChanged(sender As Object, e As EventArgs)
        If _bInhibitBitFieldEvents = False Then
            ' If a subscriber throws, this flag is never reset to False, and every later bitfield
            ' change is ignored.
            _bInhibitBitFieldEvents = True
            ' The sender must be a BitField, otherwise DirectCast throws InvalidCastException.
            RaiseEvent BitField_DataChanged(DirectCast(sender, DortaTor.Memory.BitField))
            _bInhibitBitFieldEvents = False
        End If
    End Sub
    '*********************************************************************************
    Private Sub _Register_DataChanged(sender As Object, e As EventArgs)
        If _bInhibitRegisterEvents = False Then
            ' Works like the bitfield guard: if a subscriber writes another register, that nested
            ' change raises nothing.
            _bInhibitRegisterEvents = True
            RaiseEvent Register_DataChanged(DirectCast(sender, DortaTor.Memory.Register))
            _bInhibitRegisterEvents = False
        End If
    End Sub
    '*********************************************************************************
    Private Sub _Register_Write(sender As Object, EventArgs As Clock.Components.RegisterEventArgs)
        ' Subscribers receive the register the view model returns for the reported address, not
        ' the register object carried in the event arguments.
        Dim reg = _ClockViewModel.GetRegister(EventArgs.Register.Address)
        RaiseEvent Register_Write(reg)
    End Sub
    '*********************************************************************************
    Private Sub _Register_Read(ByVal sender As Object, EventArgs As Clock.Components.RegisterEventArgs)
        Dim reg = _ClockViewModel.GetRegister(EventArgs.Register.Address)
        RaiseEvent Register_Read(reg)
    End Sub
    '*********************************************************************************
    Private Sub _Add_BitField_Events()
        For Each bitfield In _ClockViewModel.MemoryMap.BitFieldMap.MapItems
            ' Because this reuses the same method as the loop below, RemoveHandler there matches
            ' and removes this subscription.
            AddHandler bitfield.DataChanged, AddressOf _BitField_DataChanged
        Next
    End Sub
    '*********************************************************************************
    Private Sub _Remove_BitField_Events()
        For Each bitfield In _ClockViewModel.MemoryMap.BitFieldMap.MapItems
            RemoveHandler bitfield.DataChanged, AddressOf _BitField_DataChanged
        Next
    End Sub
    '*********************************************************************************
    Private Sub _Add_RegisterIO_Events()
        ' I/O relays hang on the controller's two events, not on individual registers, so one
        ' subscription covers every read and write.
        AddHandler _ClockViewModel.Controller.RegisterWrite, AddressOf _Register_Write
        AddHandler _ClockViewModel.Controller.RegisterRead, AddressOf _Register_Read
    End Sub
    '*********************************************************************************
    Private Sub _Remove_RegisterIO_Events()
        RemoveHandler _ClockViewModel.Controller.RegisterWrite, AddressOf _Register_Write
        RemoveHandler _ClockViewModel.Controller.RegisterRead, AddressOf _Register_Read
    End Sub
    '*********************************************************************************
    Private Sub _Add_Register_Events()
        For Each Register In _ClockViewModel.MemoryMap.RegisterMap.MapItems
            ' Data-change handlers are attached per register, unlike the I/O relays, so the cost
            ' grows with the size of the register map.
            AddHandler Register.DataChanged, AddressOf _Register_DataChanged
        Next
    End Sub
    '*********************************************************************************
    Private Sub _Remove_Register_Events()
        For Each Register In _ClockViewModel.MemoryMap.RegisterMap.MapItems
            ' RemoveHandler on a register that has no such handler attached does nothing, so
            ' disabling twice is harmless.
            RemoveHandler Register.DataChanged, AddressOf _Register_DataChanged
        Next
    End Sub
End Class
'*****************************************************************************************
'*END*************************************************************************************
'*****************************************************************************************
