Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Resources
Imports System.Windows.Markup
Imports System.ComponentModel
Imports Clock.Components.ViewModels
Imports Clock.Components.Windows
Imports Clock.Components.Behaviors
Imports System.Windows.Interactivity
Imports System.Xml
Imports System.Windows
Imports DortaTor.Memory
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json
Imports Microsoft.Win32

''' <summary>
''' UserControl base for one level of the screen. Power comes from the first power bitfield when one
''' is set, or from the caller otherwise. Every power change is passed on to the objects in
''' _linkedcnets.
''' </summary>
Public Class baseLevel
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Make a baseLevel dictionary for randomly appearing childwindows"
    ''' <summary>
    ''' Maps each button to the context string handed to its child window behavior. It must be
    ''' filled before InitializeChildWindowBehavior runs.
    ''' </summary>
    Protected ChildWindowDictionary As New Dictionary(Of Button, String)
#End Region

#Region "object definitions from frmMain"
    Private WithEvents dcw As DevCommWrapper = MainWindow.dcw
    Protected _power As Boolean = True
    Public _power_override As Boolean = False
    Protected _ctrlw As Double = 300, _ctrlh As Double = 300
    Protected _pdActiveLogic As Boolean = True
    Protected _ioupdate As Boolean = False
    Public MainGrid As New Grid
    Protected bgfill As LinearGradientBrush
    Protected fgstroke As New SolidColorBrush
    Protected _fillstart As New Point(0.5, 0), _fillend As New Point(0.5, 1)
    'need to have an array defined for the mainwindow to parse. net_io(0) will always have the position of the ioupdate
    Public net_io(0) As net_level
    Public sublevels() As Object = New Object() {}  'this is a place where a block can put references to all of its children objects
    Public _subs As Boolean = False
    Public _linkedcnets As New List(Of Object)
    Public _childBlocks As New List(Of baseBlock)
    Public _childLevels As New List(Of baseLevel)
    ''' <summary>
    ''' An empty array means the level has no power bitfield. Only element 0 is read or written.
    ''' </summary>
    Public _powerbf() As String = New String() {}
    Public _ioupdatebf As String = "ioupdate_reg"
#End Region

    Protected Overridable Sub RenderView()
        Me.Cursor = Cursors.Arrow

        net_io(0) = New net_level
        net_io(0)._index = 0
        net_io(0).block = Me

    End Sub
    ''' <summary>
    ''' MainGrid can have only one parent, so this overload can run only once per instance with a
    ''' canvas.
    ''' </summary>
    Protected Overridable Sub RenderView(ByVal cv As Canvas)
        Me.Cursor = Cursors.Arrow

        net_io(0) = New net_level
        net_io(0)._index = 0
        net_io(0).block = Me

        'Setup
        MainGrid.HorizontalAlignment = HorizontalAlignment.Center
        MainGrid.VerticalAlignment = VerticalAlignment.Center

        cv.Children.Add(MainGrid)
        cv.HorizontalAlignment = HorizontalAlignment.Left
        cv.VerticalAlignment = VerticalAlignment.Top
    End Sub

    'This function sets up the interactivity for children dialogs within this level of the GUI
    Protected Sub InitializeChildWindowBehavior()
        ' Each call adds another behavior to every button, so run this once after the dictionary
        ' is filled.
        For Each childButton In ChildWindowDictionary
            Dim collection = System.Windows.Interactivity.Interaction.GetBehaviors(childButton.Key)
            Dim eventBehavior As New ShowChildWindowBehavior() With {.ContextParameter = childButton.Value, .ViewModelProvider = DevCommWrapper.ClockViewModel, .WindowType = GetType(FunctionalDialog)}
            collection.Add(eventBehavior)
        Next
    End Sub


    'data should come into this object via a function call from the manager object once the baseLevel is instantiated
    Public Overridable Sub SetManager(ByRef mgmt As BaseManager)

    End Sub

    Public Overridable Sub SetFrequencyLimits(ByVal limits As FreqLim)

    End Sub


    Protected Overridable Sub Update_size()

    End Sub
    'power state is determined first by the power bitfield and second by a user override pd button
    Public Sub PowerState(ByVal _in As Boolean)
        Dim mixed_power As Boolean = _in
        If Not _power_override Then
            If _powerbf.Length > 0 Then
                mixed_power = CBool(bitfield_to_power())
            End If
        Else
            mixed_power = False
        End If
        _power = mixed_power

        Update_nets_power()
    End Sub
    Protected Sub Update_nets_power()
        'after update all attached connection nets connections
        For Each Child As Object In _linkedcnets
            ' The call is late bound, so each linked object must expose PowerState(Boolean) or the
            ' call fails at run time.
            Child.PowerState(_power)
        Next
    End Sub
    'This function will send an ioupdate if the ioupdate setting is enabled for this block instance
    Protected Sub IOUpdate()
        ' Writes 1 to the ioupdate bitfield only when _update is set for this instance.
        If _ioupdate Then
            DevCommWrapper.SetBitfield(_ioupdatebf, Hex(1))
        End If
    End Sub
    'These functions must be overloaded by the inheriting block
    Protected Overridable Function bitfield_to_power()
        If _powerbf.Length = 0 Then
            Return True
        ElseIf CInt(DevCommWrapper.GetBitfieldValueBuffer(_powerbf(0))) = 1 Then
            If _pdActiveLogic Then
                Return Not (True)
            Else
                Return True
            End If
        Else
            If _pdActiveLogic Then
                Return Not (False)
            Else
                Return False
            End If
        End If
    End Function
    Protected Overridable Sub power_to_bitfield(ByVal [bool] As Boolean)
        If _powerbf.Length > 0 Then
            DevCommWrapper.SetBitfield(_powerbf(0), Hex(Convert.ToInt16(([bool] Xor _pdActiveLogic))))
        End If
    End Sub
    'This sub is called from the loaded control on the MainWindow. It is necessary to 
    'initialize the views of the gui with the actual hardware values on startup
    Public Overridable Sub initializeBFStates(Optional ByVal update As Boolean = False)
        'initialize childblocks
        For Each childblock As baseBlock In _childBlocks
            childblock.initializeBFStates(False)
        Next
        'initialize childlevels
        For Each childlevel As baseLevel In _childLevels
            childlevel.initializeBFStates(False)
        Next
        'initialize the local baselevel object
        If Not _powerbf.Length = 0 Then
            PowerState(CBool(bitfield_to_power()))  'base levels get initialized based on their powerbitfield states
            ' With update True the existing event manager is reused, so a False call must have
            ' come before.
            If Not update Then instantiateViewModel()
            associateBitfields()
        End If

    End Sub
    Dim ClkViewModel As ClockViewModel
    Protected WithEvents _ViewModelEventManager As ViewModelEvent
    ''' <summary>
    ''' Assigning a WithEvents field moves the Handles wiring to the new manager.
    ''' </summary>
    Private Sub instantiateViewModel()
        ClkViewModel = DevCommWrapper.GetClockViewModel()
        _ViewModelEventManager = New ViewModelEvent(ClkViewModel)
    End Sub
    Protected Overridable Sub associateBitfields()
        linkBitfields(New String()() {_powerbf})
    End Sub
    Private linkedBitfieldNames() As String = New String() {}
    ''' <summary>
    ''' Flattens every name into linkedBitfieldNames and collects one register per slice. Duplicate
    ''' names are kept, and a register appears once for each slice on it.
    ''' </summary>
    Protected Sub linkBitfields(ByVal nameGroups As Array)
        'temporarily disable the events which were responsible for the call to here
        _ViewModelEventManager.BitFieldEventsEnabled = False
        'Set a temporary array of bitfield names, which will be referenced for tracking events
        linkedBitfieldNames = New String() {}   'the proper method is to use linq to check for duplicates. See FrmMain.
        Dim bfptr As UShort = 0
        For Each s() As String In nameGroups
            ' An empty name group leaves the length unchanged, since ReDim to Length - 1 is valid.
            ReDim Preserve linkedBitfieldNames(0 To linkedBitfieldNames.Length + s.Length - 1)
            For Each item As String In s
                linkedBitfieldNames(bfptr) = item
                bfptr += CUShort(1)
            Next
        Next
        'obtain pointers to the bit fields
        Dim bfs(0 To linkedBitfieldNames.Length - 1) As BitField
        Dim bfregs(-1) As Register
        For bfc = 0 To (linkedBitfieldNames.Length - 1)
            bfs(bfc) = ClkViewModel.GetBitField(linkedBitfieldNames(bfc))
            For Each bs As DortaTor.Memory.BitSlice In bfs(bfc).Slices
                Dim reg As Register = CType(bs.TargetBinding.Aggregate, Register)
                Dim c As Integer = bfregs.Length
                ReDim Preserve bfregs(c)
                bfregs(c) = reg
            Next
        Next
        ' The manager uses this register list to decide which register updates reach
        ' Register_Updated.
        _ViewModelEventManager.regs = bfregs
        _ViewModelEventManager.RegisterUpdatedEventsEnabled = True
    End Sub
    ''' <summary>
    ''' Only register events stop. linkedBitfieldNames is kept, so _AfterReset still refreshes these
    ''' bitfields.
    ''' </summary>
    Public Sub disassociateBitfields()
        _ViewModelEventManager.RegisterUpdatedEventsEnabled = False
    End Sub
    'This event is called from linkBitfields function. This event can be overridden by any inheriting baseLevel
    'objects' and can then utilize linq to check which bitfield called the event by comparing to existing 
    'bitfield arrays. see bitfield approach in frmMain.vb for more information
    Protected Overridable Sub bitfield_changed_operations(ByVal name As String)
        If _powerbf.Contains(name) Then
            PowerState(CBool(bitfield_to_power()))
            'power state handles nets upates
        End If
    End Sub
    'This method will handle the _vm_event
    Private Sub _ViewModelEventManager_Register_Updated(ByVal reg As DortaTor.Memory.Register) Handles _ViewModelEventManager.Register_Updated
        '_updated returns one register for all bitfields on that register that have changed since the last write
        'each individual bitfield within the register will need to be parsed and compared to the control array

        ' A register can hold slices of bitfields not linked here, and those are ignored. A linked
        ' bitfield with several slices on the register is handled once per slice.
        For Each bs As BitSlice In reg.Slices
            Dim bfn As BitField = CType(bs.SourceBinding.Aggregate, BitField)
            If linkedBitfieldNames.Contains(bfn.Name) Then
                bitfield_changed_operations(bfn.Name)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs for every linked name, duplicates included, whether or not register events are enabled.
    ''' </summary>
    Public Sub _AfterReset() Handles dcw.AfterReset
        'for any register changed during soft and hard resets, call the bitfield_changed_oepration
        For Each bfn As String In linkedBitfieldNames
            bitfield_changed_operations(bfn)
        Next
    End Sub

#Region "This sets up the base object storage and handling of INotifyPropertyChanged"

    'shadow properties used to store values
    ''' <summary>
    ''' Sets the width of this block (the total width of the parent display grid, "MainGrid" inlcuding any text blocks)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable Property _width As Double
        Get
            Return _ctrlw
        End Get
        Set(value As Double)
            ' The value is stored before Update_size, because overrides read _ctrlw.
            _ctrlw = value
            Update_size()
        End Set
    End Property
    ''' <summary>
    ''' Sets the Height of this block (the total height of the parent display grid, "MainGrid" inlcuding any text blocks)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overridable Property _height As Double
        Get
            Return _ctrlh
        End Get
        Set(value As Double)
            _ctrlh = value
            Update_size()
        End Set
    End Property
    ''' <summary>
    ''' Defines true or false if PowerDown on the hardware results in an unpowered (and unfunctional) control block
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property _pdlogic As Boolean
        Get
            Return _pdActiveLogic
        End Get
        Set(value As Boolean)
            ' Power is not recomputed here. The new logic applies on the next PowerState call or
            ' bitfield event.
            _pdActiveLogic = value
        End Set
    End Property
    Public Property _update() As Boolean
        Get
            Return _ioupdate
        End Get
        Set(value As Boolean)
            _ioupdate = value
        End Set
    End Property

    'base item inotifypropertychanged
    'This item will be used as the basis for updating the views (baseLevel is the first on the list)
    Protected Sub EnabledUpdated(ByVal state As Boolean)
        ' Sets power directly, bypassing both the override and the power bitfield.
        _power = state
        Update_nets_power()
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region


End Class
