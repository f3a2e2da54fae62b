Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Imports DortaTor.Memory

''' <summary>
''' UserControl base for one block of the diagram. A block holds one input frequency per net_io
''' connector, passes Fout() on to the nets and connectors it is linked to, and colours itself from
''' its power and error state. Power comes from the first power bitfield when one is set, or from
''' the caller otherwise.
''' </summary>
Public Class baseBlock
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "object definitions"
    Protected _power As Boolean = True
    Public _power_override As Boolean = False
    Protected _ctrlw As Double = 60, _ctrlh As Double = 30
    Protected _pdActiveLogic As Boolean = True
    Public MainGrid As New Grid
    Protected bgfill As LinearGradientBrush
    Protected fgstroke As Brush = Brushes.Black
    Protected _fillstart As New Point(0.5, 0), _fillend As New Point(0.5, 1)
    Protected _angle As Double = 0
    Protected _transp As Boolean = False
    ''' <summary>
    ''' The selected input. Fout() and the nets use this connector's frequency.
    ''' </summary>
    Public _index As UShort = 0
    ''' <summary>
    ''' The last index of net_io, so 1 means two inputs. Set it before RenderView.
    ''' </summary>
    Public _net_io_lindex As Integer = 0
    Public net_io() As net_connector = New net_connector() {}
    Public _frequency() As Double = New Double() {0}
    ''' <summary>
    ''' Range limits in MHz. _fmaxLimit holds the maximum; both are widened by _ftolerance when checked.
    ''' </summary>
    Protected _fmin As Double = 0, _fmaxLimit As Double = 500
    Public _ftolerance As Double = 0.0000001
    Public _error As Boolean = False
    Protected _error_override As Boolean = False
    Protected _error_low() As Integer = New Integer() {0}, _error_high() As Integer = New Integer() {0}, _init_e() As Integer = New Integer() {0}
    Public _blinks As Boolean = False
    Public _pfdflag As Boolean = False
    ''' <summary>
    ''' An empty array means the block has no power bitfield. Element _i is read or written for
    ''' power index _i.
    ''' </summary>
    Public _powerbf() As String = New String() {}
    Public _linkedcnets As New List(Of net_connector)
    Public _linkedgnets As New List(Of net_generic)
    Public _linkedcontrolnets As New List(Of net_control)
    Public _linked_hops As New List(Of net_hop)
#End Region

#Region "rendering"
    ''' <summary>
    ''' MainGrid can have only one parent, so this runs once per instance with a canvas.
    ''' </summary>
    Protected Overridable Sub RenderView(ByVal cv As Canvas)
        Me.Cursor = Cursors.Arrow
        InitializeNetConnectors()

        MainGrid.HorizontalAlignment = HorizontalAlignment.Center
        MainGrid.VerticalAlignment = VerticalAlignment.Center

        cv.Children.Add(MainGrid)
        cv.HorizontalAlignment = HorizontalAlignment.Left
        cv.VerticalAlignment = VerticalAlignment.Top
    End Sub
    ''' <summary>
    ''' Makes one connector per input (0 to _net_io_lindex), each passing its frequency and power to
    ''' this block, and sizes the per-input frequency and error arrays to match.
    ''' </summary>
    Protected Sub InitializeNetConnectors()
        ReDim Preserve net_io(_net_io_lindex)
        ReDim Preserve _frequency(_net_io_lindex)
        ReDim Preserve _error_low(_net_io_lindex)
        ReDim Preserve _error_high(_net_io_lindex)
        ReDim Preserve _init_e(_net_io_lindex)
        For i As Integer = 0 To _net_io_lindex
            If net_io(i) Is Nothing Then
                net_io(i) = New net_connector
                net_io(i)._index = CUShort(i)
                net_io(i).block = Me
            End If
        Next
    End Sub
    ''' <summary>
    ''' The diagram XAML sets no sizes, so the shape is sized and coloured once it is loaded.
    ''' </summary>
    Private Sub baseBlock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Update_size()
        Update_fill()
    End Sub
    ''' <summary>
    ''' Builds bgfill and fgstroke; the shape classes apply them. White and light blue with a black
    ''' stroke when powered, salmon with red when in error, grey when unpowered. A transparent block
    ''' keeps its stroke but has no fill.
    ''' </summary>
    Public Overridable Sub Update_fill()
        bgfill = New LinearGradientBrush
        bgfill.StartPoint = _fillstart
        bgfill.EndPoint = _fillend
        If IsPowered Then
            bgfill.GradientStops.Add(New GradientStop(Colors.White, 0.5))
            If ErrorValue Then
                bgfill.GradientStops.Add(New GradientStop(Colors.Salmon, 1))
                fgstroke = Brushes.Red
            Else
                bgfill.GradientStops.Add(New GradientStop(Colors.LightBlue, 1))
                fgstroke = Brushes.Black
            End If
        Else
            bgfill.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 0))
            bgfill.GradientStops.Add(New GradientStop(Colors.LightGray, 0.5))
            bgfill.GradientStops.Add(New GradientStop(Colors.Gray, 1))
            fgstroke = Brushes.Gray
        End If
        If _transp Then
            bgfill.GradientStops.Clear()
            bgfill.GradientStops.Add(New GradientStop(Colors.Transparent, 0.5))
        End If
    End Sub
    Protected Overridable Sub Update_size()
    End Sub
    Protected Overridable Sub Update_tooltip()
    End Sub
    Protected Overridable Sub rotate()
        Me.RenderTransform = New RotateTransform(_angle, _ctrlw / 2, _ctrlh / 2)
    End Sub
#End Region

#Region "frequency"
    ''' <summary>
    ''' Stores the frequency of input index, checks it and passes the output on.
    ''' </summary>
    Public Overridable Sub Frequency(ByVal _fin As Double, ByVal index As UShort)
        _frequency(index) = _fin
        error_check(CShort(index))
        Update_nets_freq()
    End Sub
    Protected Overridable Function Fout() As Double
        Return _frequency(_index)
    End Function
    ''' <summary>
    ''' Sends Fout() to every linked connector (the next block's input), net, hop and control net.
    ''' </summary>
    Public Sub Update_nets_freq()
        Dim f As Double = Fout()
        For Each cn As net_connector In _linkedcnets
            cn.Frequency(f)
        Next
        For Each gn As net_generic In _linkedgnets
            gn.Frequency(f)
        Next
        For Each hn As net_hop In _linked_hops
            hn.Frequency(f)
        Next
        For Each ctn As net_control In _linkedcontrolnets
            ctn.Frequency(f)
        Next
    End Sub
    ''' <summary>
    ''' In error when input index lies outside _fmin to _fmaxLimit (each widened by _ftolerance) or is not a
    ''' number. An unpowered block is never in error.
    ''' </summary>
    Public Overridable Sub error_check(Optional ByVal index As Short = 0)
        If index < 0 Then index = CShort(_index)
        _init_e(index) = 2 * _error_high(index) + _error_low(index)
        _error_low(index) = 0
        _error_high(index) = 0
        _error = False
        If _fmaxLimit + _ftolerance < _frequency(index) Then
            _error = True
            _error_high(index) = 1
        ElseIf _frequency(index) < _fmin - _ftolerance Or Double.IsNaN(_frequency(index)) Then
            _error = True
            _error_low(index) = 1
        End If
        If Not IsPowered Then
            _error = False
            _error_low(index) = 0
            _error_high(index) = 0
        End If
        If _blinks AndAlso _init_e(index) <> 2 * _error_high(index) + _error_low(index) Then Update_cells(CUShort(index))
        Update_fill()
    End Sub
    ''' <summary>
    ''' Hook for blocks that show their range errors in cells elsewhere; called when the error
    ''' state of input index changes and _blinks is set.
    ''' </summary>
    Protected Overridable Sub Update_cells(ByVal index As UShort)
    End Sub
#End Region

#Region "power and error"
    ''' <summary>
    ''' Power state is determined first by a user override, then by the power bitfield, then by
    ''' the caller. The state is passed on to the linked nets.
    ''' </summary>
    Public Sub PowerState(ByVal _in As Boolean)
        Dim mixed_power As Boolean = _in
        If Not _power_override Then
            If _powerbf.Length > 0 Then
                mixed_power = CBool(bitfield_to_power())
            End If
        Else
            mixed_power = False
        End If
        IsPowered = mixed_power
    End Sub
    Protected Sub Update_nets_power()
        For Each cn As net_connector In _linkedcnets
            cn.PowerState(_power)
        Next
        For Each gn As net_generic In _linkedgnets
            gn.PowerState(_power)
        Next
        For Each hn As net_hop In _linked_hops
            hn.PowerState(_power)
        Next
        For Each ctn As net_control In _linkedcontrolnets
            ctn.PowerState(_power)
        Next
    End Sub
    ''' <summary>
    ''' Handler for the managers' enable, lock and power events.
    ''' </summary>
    Public Sub EnableChanged(ByVal state As Boolean)
        IsPowered = state
    End Sub
    ''' <summary>
    ''' Handler for the managers' error events: an error shown whatever the frequency.
    ''' </summary>
    Public Sub ErrorChanged(ByVal state As Boolean)
        _error_override = state
        Update_fill()
    End Sub
    ''' <summary>
    ''' Only a change is passed on to the linked nets, so a loop of linked blocks ends.
    ''' </summary>
    Public Overridable Property IsPowered As Boolean
        Get
            Return _power
        End Get
        Set(value As Boolean)
            If value = _power Then Return
            _power = value
            Update_fill()
            Update_nets_power()
            NotifyPropertyChanged("IsPowered")
        End Set
    End Property
    Public Property ErrorValue As Boolean
        Get
            Return _error Or _error_override
        End Get
        Set(value As Boolean)
            _error = value
        End Set
    End Property
    Protected Overridable Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        If _powerbf.Length <= _i Then
            Return True
        End If
        ' A bitfield value of 1 means powered down when _pdActiveLogic is set.
        Dim pd As Boolean = CInt(DevCommWrapper.GetBitfieldValueBuffer(_powerbf(_i))) = 1
        Return pd Xor _pdActiveLogic
    End Function
    Protected Overridable Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i As Integer = 0)
        If _powerbf.Length > _i Then
            DevCommWrapper.SetBitfield(_powerbf(_i), Hex(Convert.ToInt16([bool] Xor _pdActiveLogic)))
        End If
    End Sub
#End Region

#Region "bitfield listeners"
    Dim ClkViewModel As Clock.Components.ViewModels.ClockViewModel
    Protected WithEvents _ViewModelEventManager As ViewModelEvent
    Protected linkedBitfieldNames() As String = New String() {}
    ''' <summary>
    ''' Called from the MainWindow to show the hardware values on start-up. With update True the
    ''' existing event manager is reused.
    ''' </summary>
    Public Overridable Sub initializeBFStates(Optional ByVal update As Boolean = False)
        If Not _powerbf.Length = 0 Then
            PowerState(CBool(bitfield_to_power()))
        End If
        If Not update Or _ViewModelEventManager Is Nothing Then
            ClkViewModel = DevCommWrapper.GetClockViewModel()
            _ViewModelEventManager = New ViewModelEvent(ClkViewModel)
        End If
        associateBitfields()
    End Sub
    Protected Overridable Sub associateBitfields()
        linkBitfields(New String()() {_powerbf})
    End Sub
    ''' <summary>
    ''' Flattens every name into linkedBitfieldNames and collects the registers behind their slices,
    ''' so that a register update reaches bitfield_changed_operations for the linked names.
    ''' </summary>
    Protected Sub linkBitfields(ByVal nameGroups As Array)
        _ViewModelEventManager.BitFieldEventsEnabled = False
        Dim names As New List(Of String)
        For Each s() As String In nameGroups
            names.AddRange(s)
        Next
        linkedBitfieldNames = names.ToArray
        Dim bfregs As New List(Of Register)
        For Each n As String In linkedBitfieldNames
            For Each bs As BitSlice In ClkViewModel.GetBitField(n).Slices
                bfregs.Add(CType(bs.TargetBinding.Aggregate, Register))
            Next
        Next
        _ViewModelEventManager.regs = bfregs.ToArray
        _ViewModelEventManager.RegisterUpdatedEventsEnabled = True
    End Sub
    Public Sub disassociateBitfields()
        If _ViewModelEventManager IsNot Nothing Then _ViewModelEventManager.RegisterUpdatedEventsEnabled = False
    End Sub
    Protected Overridable Sub bitfield_changed_operations(ByVal name As String)
        If _powerbf.Contains(name) Then
            PowerState(CBool(bitfield_to_power()))
        End If
    End Sub
    Private Sub _ViewModelEventManager_Register_Updated(ByVal reg As Register) Handles _ViewModelEventManager.Register_Updated
        For Each bs As BitSlice In reg.Slices
            Dim bfn As BitField = CType(bs.SourceBinding.Aggregate, BitField)
            If linkedBitfieldNames.Contains(bfn.Name) Then
                bitfield_changed_operations(bfn.Name)
            End If
        Next
    End Sub
#End Region

#Region "properties and events"
    Overridable Property _width As Double
        Get
            Return _ctrlw
        End Get
        Set(value As Double)
            _ctrlw = value
            Update_size()
        End Set
    End Property
    Overridable Property _height As Double
        Get
            Return _ctrlh
        End Get
        Set(value As Double)
            _ctrlh = value
            Update_size()
        End Set
    End Property
    Public Property _transparent As Boolean
        Get
            Return _transp
        End Get
        Set(value As Boolean)
            _transp = value
            Update_fill()
        End Set
    End Property
    Public Overridable Property _fminimum As Double
        Get
            Return _fmin
        End Get
        Set(value As Double)
            _fmin = value
            Update_tooltip()
        End Set
    End Property
    Public Overridable Property _fmaximum As Double
        Get
            Return _fmaxLimit
        End Get
        Set(value As Double)
            _fmaxLimit = value
            Update_tooltip()
        End Set
    End Property
    Public Overridable Property _rotation As Double
        Get
            Return _angle
        End Get
        Set(value As Double)
            _angle = value
            rotate()
        End Set
    End Property
    ''' <summary>
    ''' Defines true or false if PowerDown on the hardware results in an unpowered block.
    ''' </summary>
    Public Property _pdlogic As Boolean
        Get
            Return _pdActiveLogic
        End Get
        Set(value As Boolean)
            _pdActiveLogic = value
        End Set
    End Property

    Public Event Clicked()
    Public Event ViewModelUpdate(ByVal value As Double)
    Protected Sub RaiseClicked()
        RaiseEvent Clicked()
    End Sub
    Protected Sub RaiseViewModelUpdate(ByVal value As Double)
        RaiseEvent ViewModelUpdate(value)
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
