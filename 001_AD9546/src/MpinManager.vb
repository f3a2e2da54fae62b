' Builds seven per-pin managers (indices 0 to 6) over one shared mpinsContainer, each bound to
' that pin's output-enable, control-function and status-function bitfields. Each MpinManager maps
' bitfield updates to handlers that cache the new value and raise a per-pin event. Its property
' setters write back through the bitfield containers as hex strings. For the AD9546 the group also
' watches registers 386 to 392 and, on every read or write of one, copies its low seven bits into
' the view-model register 128 addresses lower. Each pin's containers must be assigned before its
' ConfigureEventDictionary runs, because that method keys the event map on them.
Imports DORMELIA.Evaluation.Clock
Imports DortaTor.Common
Public Class MpinGroupManager
    Inherits BaseManager

    Dim apiRef As mpinsContainer

    Public Pins As New List(Of MpinManager)

    Public Sub New(ByRef mpinsRef As mpinsContainer)
        MyBase.New()
        apiRef = mpinsRef

        ' Each pin goes into both Pins and the inherited Children collection, so the base class
        ' can reach the children while Pins keeps typed access by index.
        For i = 0 To 6
            Pins.Add(New MpinManager(apiRef, i))
            Children.Add(Pins.Last)
        Next

        ConfigureEventDictionary()
        InitializeEvents()

        ' On any other product the watcher fields stay Nothing, so _regwatcher_Handler never runs.
        If PRODUCT_NAME = "AD9546" Then
            ' GetRegister takes decimal addresses, so 386 to 392 are 0x182 to 0x188, which matches
            ' the watcher field names.
            With DevCommWrapper.ClockViewModel
                'backwards compatibility with AD9547/42 class files
                _reg182watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(386))
                _reg183watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(387))
                _reg184watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(388))
                _reg185watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(389))
                _reg186watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(390))
                _reg187watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(391))
                _reg188watcher = New ClockRegisterIOWatcher(.RegisterMap, .GetRegister(392))
            End With
        End If
    End Sub

    Private WithEvents _reg182watcher As ClockRegisterIOWatcher
    Private WithEvents _reg183watcher As ClockRegisterIOWatcher
    Private WithEvents _reg184watcher As ClockRegisterIOWatcher
    Private WithEvents _reg185watcher As ClockRegisterIOWatcher
    Private WithEvents _reg186watcher As ClockRegisterIOWatcher
    Private WithEvents _reg187watcher As ClockRegisterIOWatcher
    Private WithEvents _reg188watcher As ClockRegisterIOWatcher

    ''' <summary>
    ''' Cross-check the MUX selection between the MpinManager firmware-states and the ViewModel register
    ''' bitfield states (since the MUX register is due to be overwritten by the mpinManager firmware event-handler)
    ''' </summary>
    ''' <param name="sender">Sender of the updated register</param>
    ''' <param name="e">Event Arguments passed in updating register data</param>
    ''' <remarks>
    ''' This is the secondary MUX handler - 
    ''' as we have an Enum and a related bitfield on control function - ensure they are in sync
    ''' </remarks>
    Private Sub _regwatcher_Handler(sender As Object, e As EventArgs) Handles _reg188watcher.Write, _reg187watcher.Write, _reg186watcher.Write, _reg185watcher.Write, _reg184watcher.Write, _reg183watcher.Write, _reg182watcher.Write,
                                                                        _reg188watcher.Read, _reg187watcher.Read, _reg186watcher.Read, _reg185watcher.Read, _reg184watcher.Read, _reg183watcher.Read, _reg182watcher.Read
        ' TryCast yields Nothing for any sender that is not a watcher, and such calls are ignored.
        Dim r = TryCast(sender, ClockRegisterIOWatcher)
        If r IsNot Nothing Then
            ' The mirror register sits 128 below the watched one, so register 386 (0x182) maps to
            ' 258 (0x102).
            Dim addr = r.Register.Address - 128
            Dim vmReg As DortaTor.Memory.Register = DevCommWrapper.ClockViewModel.GetRegister(addr)
            'space the register to the select pin on the controlFunc register:
            If vmReg IsNot Nothing Then
                ' Only bits 6 to 0 are replaced and the higher bits keep their view-model value.
                ' For example, a view-model value of 0xC5 and a watched value of 0x12 give 0x92.
                ' Assigning the whole vector back is what stores the change.
                Dim dat As New BitVector(vmReg.Data)
                dat(6, 0) = r.Register.Data(6, 0)
                vmReg.Data = dat
            End If
        End If
    End Sub
End Class

''' <summary>
''' Wraps one multi-function pin and turns its three register bitfields into cached UInt16 values
''' and change events tagged with the pin index.
''' </summary>
Public Class MpinManager
    Inherits BaseManager

#Region "Register Objects"
    Protected outputEn As BitFieldContainer
    Protected controlFunc As BitFieldContainer
    Protected statusFunc As BitFieldContainer

    'the api Reference is to manage the register objects safely in different scopes:
    Dim apiRef As mpinsContainer

    ''' <summary>
    ''' Only indices 0 to 6 select containers; any other index leaves all three containers as
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByRef mpinsRef As mpinsContainer, ByVal i As UInt16)
        MyBase.New()
        Index = i
        apiRef = mpinsRef

        'register bootstrap access: common (depends on index)
        Select Case Index
            Case 0
                outputEn = apiRef.mpin0_oe
                controlFunc = apiRef.mpin0_function_control
                statusFunc = apiRef.mpin0_function_status
            Case 1
                outputEn = apiRef.mpin1_oe
                controlFunc = apiRef.mpin1_function_control
                statusFunc = apiRef.mpin1_function_status
            Case 2
                outputEn = apiRef.mpin2_oe
                controlFunc = apiRef.mpin2_function_control
                statusFunc = apiRef.mpin2_function_status
            Case 3
                outputEn = apiRef.mpin3_oe
                controlFunc = apiRef.mpin3_function_control
                statusFunc = apiRef.mpin3_function_status
            Case 4
                outputEn = apiRef.mpin4_oe
                controlFunc = apiRef.mpin4_function_control
                statusFunc = apiRef.mpin4_function_status
            Case 5
                outputEn = apiRef.mpin5_oe
                controlFunc = apiRef.mpin5_function_control
                statusFunc = apiRef.mpin5_function_status
            Case 6
                outputEn = apiRef.mpin6_oe
                controlFunc = apiRef.mpin6_function_control
                statusFunc = apiRef.mpin6_function_status
        End Select


        ' These calls must run after the Select Case, because ConfigureEventDictionary uses the
        ' three containers as dictionary keys.
        ConfigureEventDictionary()
        SetBitfieldLimits()
        SetFreqLimits()
        InitializeEvents()
    End Sub
    Protected Overrides Sub ConfigureEventDictionary()
        ' Each container is paired with its handler, so an update to that bitfield re-reads the
        ' field and may raise the matching event.
        MyBase.ConfigureEventDictionary()
        'bitfield to method mapping (can have more than one rev address per bf)
        EventConnections.Add(outputEn, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf OutputEnableBitfield))
        EventConnections.Add(controlFunc, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf ControlFunctionBitfield))
        EventConnections.Add(statusFunc, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf StatusFunctionBitfield))
    End Sub


    Protected Sub SetBitfieldLimits()
    End Sub

    Public Sub SetFreqLimits()
        ' The allowed range is 1 Hz to 500,000,000 Hz, stored after scaling by Hz_to_MHz.
        FreqMin = 1 * Hz_to_MHz
        FreqMax = 500000000 * Hz_to_MHz
    End Sub

    Protected Overrides Sub TriggerOutgoingEvents()
        ' All three events fire with the cached values whether or not anything changed, and then
        ' the base class raises its own.
        RaiseEvent OutputEnableUpdated(Index, Me.OutputEnable)
        RaiseEvent ControlFunctionUpdated(Index, Me.ControlFunction)
        RaiseEvent StatusFunctionUpdated(Index, Me.StatusFunction)

        MyBase.TriggerOutgoingEvents()
    End Sub

#Region "Bitfield to Method Mapping"

    Private Sub OutputEnableBitfield(ByVal reg As DortaTor.Memory.Register)
        ' The cache is updated before the event is raised, so listeners that read OutputEnable see
        ' the new value. With a cached 0 and a field value of 1, the cache becomes 1 and the event
        ' fires. A second call with 1 fires nothing unless ForceUpdate is set.
        Dim Fbuffered As UInt16 = outputEn.BitField.Data
        If Me.OutputEnableBitfieldValue <> Fbuffered Or ForceUpdate Then
            Me.OutputEnableBitfieldValue = Fbuffered
            RaiseEvent OutputEnableUpdated(Index, Fbuffered)
        End If
    End Sub
    Private Sub ControlFunctionBitfield(ByVal reg As DortaTor.Memory.Register)
        ' Uses the same change-or-ForceUpdate rule as OutputEnableBitfield.
        Dim Fbuffered As UInt16 = controlFunc.BitField.Data
        If Me.ControlFunctionBitfieldValue <> Fbuffered Or ForceUpdate Then
            Me.ControlFunctionBitfieldValue = Fbuffered
            RaiseEvent ControlFunctionUpdated(Index, Fbuffered)
        End If
    End Sub
    Private Sub StatusFunctionBitfield(ByVal reg As DortaTor.Memory.Register)
        ' Uses the same change-or-ForceUpdate rule as OutputEnableBitfield.
        Dim Fbuffered As UInt16 = statusFunc.BitField.Data
        If Me.StatusFunctionBitfieldValue <> Fbuffered Or ForceUpdate Then
            Me.StatusFunctionBitfieldValue = Fbuffered
            RaiseEvent StatusFunctionUpdated(Index, Fbuffered)
        End If
    End Sub
#End Region

#End Region


#Region "Properties for this particular display"
    ''' <summary>
    ''' Set once in the constructor and passed as the first argument of every event, so listeners
    ''' can tell the pins apart.
    ''' </summary>
    Public Property Index As UInt16 = 0

    Public Event OutputEnableUpdated(ByVal index As UInt16, ByVal value As UInt16)
    Public Property OutputEnable As UInt16
        Get
            Return OutputEnableBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            ' Writes go through the container as a hex string, for example 10 becomes "A". The
            ' setter leaves the cached value alone; it changes only in OutputEnableBitfield.
            If value <> OutputEnable Then
                outputEn.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property

    Public Event ControlFunctionUpdated(ByVal index As UInt16, ByVal value As UInt16)
    Public Property ControlFunction As UInt16
        Get
            Return ControlFunctionBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            ' As with OutputEnable, a value equal to the cache is not written, and the cache
            ' changes only in ControlFunctionBitfield.
            If value <> ControlFunction Then
                controlFunc.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property

    Public Event StatusFunctionUpdated(ByVal index As UInt16, ByVal value As UInt16)
    Public Property StatusFunction As UInt16
        Get
            Return StatusFunctionBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            ' As with OutputEnable, a value equal to the cache is not written, and the cache
            ' changes only in StatusFunctionBitfield.
            If value <> StatusFunction Then
                statusFunc.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' These caches hold 0 until the first handler call, so the getters return 0 until then.
    ''' </summary>
    Public Property OutputEnableBitfieldValue As UInt16 = 0
    Public Property ControlFunctionBitfieldValue As UInt16 = 0
    Public Property StatusFunctionBitfieldValue As UInt16 = 0
#End Region

End Class
