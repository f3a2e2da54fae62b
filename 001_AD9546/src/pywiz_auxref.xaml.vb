' Code-behind for one auxiliary reference input block. Frequency, set point, enable flag and M-pin
' choice are kept as wizard input parameters, while input divider, period and receiver power-down
' come back as device bitfields at the block's reference index. Once outputs load, an enabled
' block without a local error hands its frequency to the chip manager's matching aux reference.
' Pin use is shared with the enclosing pywiz_aux_references found on Loaded: its free-pin list
' filters the MPins view, and switching the block on claims the first free pin.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.DependencyObject
Imports System.Windows.Data
Class pywiz_auxiliary_reference
    Inherits base_pywiz

    ''' <summary>
    ''' Device reference index, kept 4 above the aux reference number, so AuxRefIndex 0 stores 4.
    ''' The bitfields are bound from this value, so it must be set before InitOutputParams runs.
    ''' </summary>
    Private _index As UInt16 = 0

    '   Initalize block controls
    Private indivParam As pyWizBitfieldParam
    Private periodParam As pyWizBitfieldParam
    Private pdParam As pyWizBitfieldParam

    Private ftdcDisplay As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    
    Private input_freq As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_setPoint As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_mpin As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")


    Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        '   Load the Block Controls by Key
        _children.Add(InputFrequency.Name, InputFrequency)
        _children.Add(SetPointFrequency.Name, SetPointFrequency)

        ' The demodulator joins _children only when HasAuxRefDemod allows it; otherwise it is
        ' collapsed out of the layout.
        If HasAuxRefDemod() Then
            _children.Add(Demodulator.Name, Demodulator)
        Else
            Demodulator.Visibility = Windows.Visibility.Collapsed
        End If
        MPins.Filter = AddressOf MPinsFilter


    End Sub

    '   Initalize block outputs
    Protected Overrides Sub InitOutputParams()
        Dim _paramRef As pyWizBitfieldParam
        '   Declare and set the Input Divide param 
        _paramRef = New pyWizBitfieldParam(Me, _apiRef.refs(_index).period.r, wizObj, "InputDivide")
        _output_params.Add(_paramRef.Method, _paramRef)
        indivParam = _paramRef

        _paramRef = New pyWizBitfieldParam(Me, _apiRef.refs(_index).period.period, wizObj, "Period")
        _output_params.Add(_paramRef.Method, _paramRef)
        periodParam = _paramRef

        _paramRef = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.ref_tdc_a_pd, wizObj, "PowerDown")
        ' Only the power-down field has AutoLoad switched off.
        _paramRef.AutoLoad = False
        _output_params.Add(_paramRef.Method, _paramRef)
        pdParam = _paramRef

        MyBase.InitOutputParams()

    End Sub

    Protected Overrides Sub InitInputParams()

        Dim ip As pyWizInputParam = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(ip.Method, ip)
        input_freq = ip

        ip = New pyWizInputParam(wizObj, "SetPoint", SetPointFrequency._default, False)
        _input_params.Add(ip.Method, ip)
        input_setPoint = ip

        ip = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(ip.Method, ip)
        input_enable = ip

        ' The default pin equals the aux reference number, so aux ref 2 starts on M2.
        ip = New pyWizInputParam(wizObj, "Mpin", Me.AuxRefIndex.ToString)
        _input_params.Add(ip.Method, ip)
        input_mpin = ip

        ' The demodulator gets its manager even when it is collapsed and left out of _children.
        Demodulator.SetManager(_chipManager.InputSources.AuxRefs(Me.AuxRefIndex).Demod)
        MyBase.InitInputParams()

    End Sub
    Protected Overrides Sub InitDisplayParams()

        Dim ip As pyWizInputParam = New pyWizInputParam(wizObj, "Ftdc", "0")
        ip.IsSilent = True
        _display_params.Add(ip.Method, ip)
        ftdcDisplay = ip

        MyBase.InitDisplayParams()

    End Sub

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()
        ' Assigning Enable to itself reruns the setter after syncing, so demodulator forcing, the
        ' notification and the pin lists follow the synced value.
        Me.Enable = Me.Enable

    End Sub

    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
        ' And does not short-circuit, so Enable is read even when LocalError is set.
        If Not Me.LocalError And Me.Enable Then
            _chipManager.InputSources.AuxRefs(Me.AuxRefIndex).UserFreq = CType(Me.input_freq.BufferedValue, Double)
        End If

    End Sub

    Property Index() As UInt16
        Get
            Return Me._index
        End Get
        Set(ByVal value As UInt16)
            Me._index = value
            Demodulator.Index = value
        End Set
    End Property

    Property AuxRefIndex() As UInt16
        Get
            ' Reverses the offset, so _index 6 gives 2. The result fits UInt16 only when _index is
            ' at least 4.
            Return CType(Me._index - 4, UInt16)
        End Get
        Set(ByVal value As UInt16)
            '   The Aux Ref Index is defined at Creation and
            '   will never be modified
            Me._index = CType(value + 4, UInt16)
        End Set
    End Property

    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        Me.UpdateWizInputParam(input_freq)
    End Sub
    Protected Sub SyncSetPoint(ByVal valueRef As String) Handles SetPointFrequency.Sync
        input_setPoint.Value = valueRef
        Me.UpdateWizInputParam(input_setPoint)
    End Sub

    Private Sub pywiz_auxiliary_reference_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim parentElement As FrameworkElement = FindParent(Me)
        ' TryCast leaves _parent as Nothing when no such ancestor exists. Because _parent is
        ' WithEvents, assigning it attaches the AvailableMPins_Changed handler.
        Me._parent = TryCast(parentElement, pywiz_aux_references)

        Me.NotifyPropertyChanged("SelectedMPin")

    End Sub

    Private WithEvents _parent As pywiz_aux_references

    Private Function MPinsFilter(ByVal item As Object) As Boolean
        If _parent Is Nothing Then
            Return True
        Else
            ' With a parent, a pin is listed when it is free, or when the block is enabled and the
            ' pin is its own selection, which keeps a claimed pin visible to its owner. A disabled
            ' block sees only free pins.
            If (Me.Enable And item = Me.SelectedMPin) Or Me._AvailableMPins.Contains(CStr(item)) Then
                Return True
            ElseIf Not Me.Enable And Me._AvailableMPins.Contains(CStr(item)) Then
                Return True
            End If
            Return False
        End If
       
    End Function

    Private _mpins As ICollectionView = CollectionViewSource.GetDefaultView(New List(Of String) From {"M0", "M1", "M2", "M3", "M4", "M5", "M6"})
    Dim _SelectedMPin As String
    Public ReadOnly Property MPins() As ICollectionView
        Get
            Return _mpins
        End Get
    End Property

    Public Overrides Property Enable() As Boolean
        Get
            Dim retVal As Boolean
            ' The block is enabled only when the base is enabled and the buffered flag maps to
            ' True; a value missing from the map reads as disabled.
            retVal = MyBase.Enable
            Try
                retVal = retVal And Me._int2boolDict(Me.input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
                retVal = False
            End Try
            Return retVal
        End Get
        Set(value As Boolean)
            ' This is True only for an off-to-on request, so it must be read before the stored
            ' value is overwritten below.
            Dim _update As Boolean = (CType(Me.input_enable.Value, Double) = 0) And value
            Me.input_enable.Value = Me._bool2intDict(value)
            UpdateWizInputParam(Me.input_enable)
            ' Rereads the effective state, which folds in MyBase.Enable, so the demodulator
            ' follows what the getter reports rather than the request.
            value = Me.Enable


            Me.Demodulator.ForceDisable = Not value
            TopRef.NotifyPropertyChanged(Me.Name & "Enable")
            If _update Then
                ' Switching on claims the first free pin and needs a non-empty list; with M2 and
                ' M5 free, the block takes M2.
                Me.SelectedMPin = _AvailableMPins(0)
            End If
            Me.NotifyPropertyChanged("SelectedMPin")
            Me.UpdateAvailableMPins()
        End Set
    End Property

    '   Mpin Controls
    Public Property Mpin() As UInt16
        Get
            Return Convert.ToUInt16(Me.input_mpin.BufferedValue)
        End Get
        Set(value As UInt16)
            ' The parameter changes only when the pin string differs, but the notification and the
            ' parent refresh run on every assignment.
            If Me.input_mpin.Value <> value.ToString Then
                Me.input_mpin.Value = value.ToString
                UpdateWizInputParam(Me.input_mpin)
            End If

            Me.NotifyPropertyChanged("SelectedMPin")
            Me.UpdateAvailableMPins()
        End Set
    End Property
    Public Property SelectedMPin() As String
        Get
            ' The name is rebuilt from the buffered pin on each read, so 3 gives "M3" and the
            ' cache tracks the parameter.
            Me._SelectedMPin = String.Format("M{0}", Me.Mpin())
            Return Me._SelectedMPin

        End Get
        Set(value As String)
            If value IsNot Nothing Then
                If Me._SelectedMPin <> value Then
                    Me._SelectedMPin = value
                    ' Trim removes the M, so "M5" gives pin 5; anything other than M plus digits
                    ' makes Convert throw.
                    Me.Mpin = Convert.ToUInt16(Me._SelectedMPin.Trim("M"c))
                End If
            End If
        End Set
    End Property

    '   Output Controls
    ReadOnly Property InputDivide() As String
        Get
            Return Me.OutputReturn(indivParam)
        End Get
    End Property

    ReadOnly Property Period() As String
        Get
            Return Me.OutputReturn(periodParam)
        End Get
    End Property

    ReadOnly Property PowerDown() As String
        Get
            Dim retVal As String = Me.OutputReturn(pdParam)
            ' After initialization, a power-down value of "0" read while the block is disabled
            ' turns Enable on, bringing the block's enable state in line with the loaded receiver.
            If Me._initialized And Not Me.Enable And retVal = "0" Then
                Me.Enable = True
            End If
            Return retVal

        End Get
    End Property

    ReadOnly Property Ftdc() As String
        Get
            Return Me.ftdcDisplay.BufferedValue
        End Get
    End Property

    Public Shared Function FindParent(ByVal fwObject As FrameworkElement) As FrameworkElement


        Dim retVal As FrameworkElement = CType(fwObject.Parent, FrameworkElement)

        ' Walks up the logical parents until a pywiz_aux_references is found; reaching the top of
        ' the tree returns Nothing.
        Do Until retVal Is Nothing

            If TypeOf retVal Is pywiz_aux_references Then
                Exit Do
            Else
                retVal = CType(retVal.Parent, FrameworkElement)

            End If
        Loop

        Return retVal
    End Function

    Private Sub UpdateAvailableMPins()
        If _parent IsNot Nothing Then
            Me._parent.RefreshAvailableMPins()
        End If
    End Sub

    Private Sub _parent_AvailableMPins_Changed(sender As Object, e As EventArgs) Handles _parent.AvailableMPins_Changed
        ' Reruns MPinsFilter over every pin when the parent reports a change.
        Me.MPins.Refresh()
    End Sub

    Private ReadOnly Property _AvailableMPins As List(Of String)
        Get
            ' Before a parent is found, all seven pins count as free.
            If Me._parent IsNot Nothing Then
                Return Me._parent.AvailableMPins
            Else
                Return New List(Of String) From {"M0", "M1", "M2", "M3", "M4", "M5", "M6"}
            End If
        End Get
    End Property
End Class
