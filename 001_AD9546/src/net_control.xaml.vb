' Draws a net line whose colour follows a power state kept in step with a power-down bitfield in
' the clock view model. After construction, initializeBFStates reads the current power bit,
' creates the view model event manager, then registers the bitfields to watch. When a watched
' bitfield changes, the event handler passes its name to bitfield_changed_operations, which works
' out the power state again. Writing a power state goes through power_to_bitfield, which may also
' write the ioupdate bitfield. _pdActiveLogic inverts the bit, so a set power-down bit means
' unpowered.
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports DortaTor.Memory
Imports System.Windows
Imports System.Windows.DataObject

Imports Clock.AD9517.ViewModels
Imports Clock.Definitions
Imports Clock
Imports Clock.Components.ViewModels
Imports Clock.Components.Common

Imports DORMELIA.Evaluation
Imports DORMELIA.Interfaces

Public Class net_control
    Inherits baseNet

#Region "declarations"
    Public _disabled As Boolean = False

    Protected _pdActiveLogic As Boolean = True  'boolean toggle, should Pwr_down=True cause _Power = True;   
    Protected _ioupdate As Boolean = False      'toggle for operation to write register when _Power is changed: True means ioupdate() happens on change

    Dim ClkViewModel As ClockViewModel
    Protected WithEvents _ViewModelEventManager As ViewModelEvent
    Public _powerbf() As String = {}
    Public _ioupdatebf As String = "ioupdate_reg"
#End Region

#Region "constructor"
    Public Sub New()
        _fmaximum = 0
        InitializeComponent()

        Me.RenderView(MainCanvas)

        Me.net.Stroke = Brushes.Blue
        Me.net.StrokeThickness = 2
    End Sub
#End Region

#Region "functions"
    ''' <summary>
    ''' Colour rules: unpowered is gray; when powered, error (red) wins over disabled (gray), and
    ''' otherwise the net is blue.
    ''' </summary>
    Public Overrides Sub Update_fill()

        Dim br As New SolidColorBrush()

        If _power Then
            If _error Then
                br = Brushes.Red
            ElseIf _disabled Then
                br = Brushes.Gray
            Else
                br = Brushes.Blue
            End If

        Else
            br = Brushes.Gray
        End If

        Me.net.Stroke = br

    End Sub

    ''' <summary>
    ''' A nonzero bitfield counts as set. With _pdActiveLogic True, a value of 1 returns False
    ''' (powered down) and 0 returns True. If _i is past the end of _powerbf (for example, when it
    ''' is empty), the current _power comes back unchanged.
    ''' </summary>
    Protected Overridable Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        Dim pwr As Boolean
        Try
            pwr = (GetBitfieldValueBuffer(_powerbf(_i)) <> 0)
        Catch ex As IndexOutOfRangeException
            Return _power
        End Try

        If _pdActiveLogic Then
            Return Not pwr
        Else
            Return pwr
        End If
    End Function

    Protected Overridable Sub power_to_bitfield(ByVal bool As Boolean, Optional ByVal _i As Integer = 0)
        Try
            If _pdActiveLogic Then
                ' With power True, Not gives False, Convert.ToInt16 gives 0 and Hex gives "0", so
                ' the power-down bit is cleared.
                SetBitfield(_powerbf(_i), Hex(Convert.ToInt16(Not (bool)))) 'if pd-active-logic, then invert value
            Else
                SetBitfield(_powerbf(_i), Hex(Convert.ToInt16(bool)))
            End If

        Catch oor As IndexOutOfRangeException
        End Try
        ' This runs even when the index was out of range and no bitfield was written.
        IOUpdate()
    End Sub

    Public Overridable Sub initializeBFStates()
        ' The power state is read before the event manager exists, so this first read fires no
        ' handler.
        PowerState(bitfield_to_power())
        instantiateViewModel()
        associateBitfields()
    End Sub

    Private Sub instantiateViewModel()
        ClkViewModel = GetClockViewModel()
        _ViewModelEventManager = New ViewModelEvent(ClkViewModel)
    End Sub

    Protected Overridable Sub associateBitfields()
        linkBitfields(New Array() {_powerbf})
    End Sub

    ''' <summary>
    ''' Flattens the groups of names into one array, for example {"a","b"} and {"c"} into three
    ''' names. It looks up each BitField and hands the list to the event manager. Events are off
    ''' while the list is replaced.
    ''' </summary>
    Protected Sub linkBitfields(ByVal nameGroups As Array)
        Dim nameCount As UShort
        Dim x As Integer

        _ViewModelEventManager.BitFieldEventsEnabled = False

        Dim bfnames() As String = {}
        For Each names As String() In nameGroups
            ReDim Preserve bfnames(0 To bfnames.Length + names.Length - 1)
            For Each name As String In names
                bfnames(nameCount) = name
                nameCount += 1
            Next name
        Next names

        Dim bfs(0 To bfnames.Length - 1) As BitField
        For x = 0 To bfnames.Length - 1
            bfs(x) = ClkViewModel.GetBitField(bfnames(x))
        Next

        _ViewModelEventManager.bfs = bfs
        _ViewModelEventManager.BitFieldEventsEnabled = True
    End Sub

    Protected Overridable Sub bitfield_changed_operations(ByVal name As String)
        ' Only names in _powerbf trigger a power update; subclasses can override this to react to
        ' other linked fields.
        If _powerbf.Contains(name) Then PowerState(bitfield_to_power)
    End Sub

    Private Sub _ViewModelEventManager_BitField_DataChanged(ByVal BitField As DortaTor.Memory.BitField) Handles _ViewModelEventManager.BitField_DataChanged
        bitfield_changed_operations(BitField.Name)
    End Sub

    ''' <summary>
    ''' Register writes are received but ignored here.
    ''' </summary>
    Private Sub _ViewModelEventManager_Register_Write(ByVal Register As DortaTor.Memory.Register) Handles _ViewModelEventManager.Register_Write
    End Sub

    Protected Sub IOUpdate()
        ' A 1 is written to _ioupdatebf only when _ioupdate is set through the _update property.
        If _ioupdate Then
            Try
                SetBitfield(_ioupdatebf, Hex(1))
            Catch oor As IndexOutOfRangeException
            End Try
        End If
    End Sub

#End Region

#Region "propeties"
    Public Property _pdlogic() As Boolean
        Get
            Return _pdActiveLogic
        End Get
        Set(ByVal value As Boolean)
            _pdActiveLogic = value
        End Set
    End Property
    Public Property _update() As Boolean
        Get
            Return _ioupdate
        End Get
        Set(ByVal value As Boolean)
            _ioupdate = value
        End Set
    End Property
#End Region

End Class
