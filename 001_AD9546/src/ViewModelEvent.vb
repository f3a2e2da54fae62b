' Relays change notifications from a clock view model's bit fields, registers, register view
' models and controller reads and writes as this object's own events, so listeners subscribe in
' one place. Each kind of relay is wired or unwired by setting its enabled property, which adds or
' removes handlers on the sources that exist at that moment. The constructor turns on the
' bit-field, register and register I/O relays, but not the register-updated relay. The public bfs
' and regs arrays are read only when a relay is enabled, so they must be filled before
' BitFieldEventsEnabled or RegisterUpdatedEventsEnabled is set to True.
Imports Clock.Components
Imports Clock.Components.ViewModels
Imports DortaTor.Memory
Imports DortaTor.Common
Imports DORMELIA.Evaluation

Public Class ViewModelEvent
  Dim _ClockViewModel As ClockViewModel = Nothing
  ''' <summary>
  ''' Holds the view models matched to regs when the updated relay was enabled, so removal detaches
  ''' exactly those same objects.
  ''' </summary>
  Dim _regvm() As RegisterViewModel = {}
  Dim _BitField_Events_Enabled As Boolean = False
  Dim _RegisterIO_Events_Enabled As Boolean = False
  Dim _Register_Events_Enabled As Boolean = False
  Dim _Register_Updated_Events_Enabled As Boolean = False
  ''' <summary>
  ''' Re-entrancy guards; the register flag is shared by the data-changed and updated relays, so
  ''' while either is being raised the other is dropped.
  ''' </summary>
  Dim _bInhibitBitFieldEvents As Boolean = False
  Dim _bInhibitRegisterEvents As Boolean = False
  Public bfs() As BitField = {}
  Public regs() As Register = {}
  Public Event BitField_DataChanged(ByVal BitField As BitField)
  Public Event Register_Write(ByVal Register As Register)
  Public Event Register_Read(ByVal Register As Register)
  Public Event Register_DataChanged(ByVal Register As Register)
  Public Event Register_Updated(ByVal Register As Register)

  ''' <summary>
  ''' Suppresses Register_Updated forwarding without detaching any handlers.
  ''' </summary>
  Public Property RegisterUpdatedEventsAllowed As Boolean = True

  Sub New(ByVal ViewModel As ClockViewModel)
    _ClockViewModel = ViewModel
    ' bfs is still empty here, so no bit-field handlers attach until this property is set again
    ' after bfs is filled.
    Me.BitFieldEventsEnabled = True
    Me.RegisterEventsEnabled = True
    Me.RegisterIOEventsEnabled = True
  End Sub

#Region "Class Properties - Public"
  Property BitFieldEventsEnabled As Boolean
    Get
      Return _BitField_Events_Enabled
    End Get
    Set(value As Boolean)
      If (value) Then
        _Add_BitField_Events()
      Else
        _Remove_BitField_Events()
      End If
      _BitField_Events_Enabled = value
    End Set
  End Property
  Property RegisterIOEventsEnabled As Boolean
    Get
      Return _RegisterIO_Events_Enabled
    End Get
    Set(value As Boolean)
      If (value) Then
        _Add_RegisterIO_Events()
      Else
        _Remove_RegisterIO_Events()
      End If
      _RegisterIO_Events_Enabled = value
    End Set
  End Property
  Property RegisterEventsEnabled As Boolean
    Get
      Return _Register_Events_Enabled
    End Get
    Set(value As Boolean)
      If (value) Then
        _Add_Register_Events()
      Else
        _Remove_Register_Events()
      End If
      _Register_Events_Enabled = value
    End Set
  End Property
  Property RegisterUpdatedEventsEnabled As Boolean
    Get
      Return _Register_Updated_Events_Enabled
    End Get
    Set(value As Boolean)
      If (value) Then
        _Add_Register_Updated_Events()
      Else
        _Remove_Register_Updated_Events()
      End If
      _Register_Updated_Events_Enabled = value
    End Set
  End Property
#End Region

#Region "Class Methods  - Private"
  ''' <summary>
  ''' While BitField_DataChanged is being handled, a bit-field change made by a listener is not
  ''' relayed; it is dropped, not queued.
  ''' </summary>
  Private Sub _BitField_DataChanged(sender As Object, e As System.EventArgs)
    If (Not (_bInhibitBitFieldEvents)) Then
      _bInhibitBitFieldEvents = True
      RaiseEvent BitField_DataChanged(sender)
      _bInhibitBitFieldEvents = False
    End If
  End Sub
  Private Sub _Register_DataChanged(sender As Object, e As System.EventArgs)
    If (Not (_bInhibitRegisterEvents)) Then
      _bInhibitRegisterEvents = True
      RaiseEvent Register_DataChanged(sender)
      _bInhibitRegisterEvents = False
    End If
  End Sub

  ''' <summary>
  ''' Forwards only the transition to IsDataEqual being True: a PropertyChanged for "IsDataEqual"
  ''' with the value False, or for any other property, is ignored. The Register raised is looked up
  ''' by the view model's Name.
  ''' </summary>
  Private Sub _Register_Updated(senderObj As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    Dim sender As RegisterViewModel = DirectCast(senderObj, RegisterViewModel)
    If (RegisterUpdatedEventsAllowed And e.PropertyName = "IsDataEqual" AndAlso sender.IsDataEqual) Then
      If (Not (_bInhibitRegisterEvents)) Then
        _bInhibitRegisterEvents = True
        Dim reg As Register = _ClockViewModel.GetRegister(sender.Name)
        RaiseEvent Register_Updated(reg)
        _bInhibitRegisterEvents = False
      End If
    End If
  End Sub
  ''' <summary>
  ''' The Register is re-resolved by address through the clock view model, so listeners receive that
  ''' map's Register, not the one carried in the event arguments.
  ''' </summary>
  Private Sub _Register_Write(ByVal sender As Object, ByVal EventArgs As RegisterEventArgs)
    Dim reg As Register = _ClockViewModel.GetRegister(EventArgs.Register.Address)
    RaiseEvent Register_Write(reg)
  End Sub
  Private Sub _Register_Read(ByVal sender As Object, ByVal EventArgs As RegisterEventArgs)
    Dim reg As Register = _ClockViewModel.GetRegister(EventArgs.Register.Address)
    RaiseEvent Register_Read(reg)
  End Sub

  Private Sub _Add_BitField_Events()
    For Each bf As BitField In bfs
      AddHandler bf.DataChanged, AddressOf _BitField_DataChanged
    Next
  End Sub
  Private Sub _Remove_BitField_Events()
    For Each bf As BitField In bfs
      RemoveHandler bf.DataChanged, AddressOf _BitField_DataChanged
    Next
  End Sub

  Private Sub _Add_RegisterIO_Events()
    AddHandler _ClockViewModel.Controller.RegisterWrite, AddressOf _Register_Write
    AddHandler _ClockViewModel.Controller.RegisterRead, AddressOf _Register_Read
  End Sub
  Private Sub _Remove_RegisterIO_Events()
    RemoveHandler _ClockViewModel.Controller.RegisterWrite, AddressOf _Register_Write
    RemoveHandler _ClockViewModel.Controller.RegisterRead, AddressOf _Register_Read
  End Sub

  Private Sub _Add_Register_Updated_Events()
    ' Sizes the cache to match regs; when regs is empty, this resizes to upper bound -1, which
    ' gives an empty array, and the loop does not run.
    ReDim Preserve _regvm(regs.Length - 1)
    For i As Integer = 0 To regs.Length - 1
      ' Matches by address and takes the first hit; the match is cast to RegisterViewModel before
      ' its PropertyChanged is hooked.
      _regvm(i) = CType(_ClockViewModel.RegisterMap.AllRegisters.Where(Function(reg) reg.Address = regs(i).Address).Select(Function(reg) reg).FirstOrDefault, RegisterViewModel)
      AddHandler (_regvm(i)).PropertyChanged, AddressOf _Register_Updated
    Next
  End Sub
  Private Sub _Remove_Register_Updated_Events()
    ' Walks the cached view models rather than regs, so entries added to regs after enabling do
    ' not affect what is detached.
    For i As Integer = 0 To _regvm.Length - 1
      RemoveHandler (_regvm(i)).PropertyChanged, AddressOf _Register_Updated
    Next
  End Sub
  Private Sub _Add_Register_Events()
    ' Covers every register in the memory map, independent of regs.
    For Each reg As DortaTor.Memory.Register In _ClockViewModel.MemoryMap.RegisterMap.MapItems
      AddHandler reg.DataChanged, AddressOf _Register_DataChanged
    Next
  End Sub
  Private Sub _Remove_Register_Events()
    For Each reg As DortaTor.Memory.Register In _ClockViewModel.MemoryMap.RegisterMap.MapItems
      RemoveHandler reg.DataChanged, AddressOf _Register_DataChanged
    Next
  End Sub

#End Region

#Region "Class Methods  - Public"
  ''' <summary>
  ''' Raises Register_Updated for only the first entry of regs. It bypasses
  ''' RegisterUpdatedEventsAllowed and the inhibit flag, and does nothing when regs is empty.
  ''' </summary>
  Public Sub RaiseRegisterUpdated()
    If regs.Length > 0 Then
      RaiseEvent Register_Updated(regs(0))
    End If
  End Sub

#End Region

End Class
