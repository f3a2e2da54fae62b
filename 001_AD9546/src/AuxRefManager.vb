' Tracks which multifunction pin, if any, routes this aux reference, and keeps that in step both
' ways. The constructor records for every pin whether it is an input (OutputEnable 0) carrying
' this reference's control-function code, and subscribes to the pin's change events. PinChanged
' refreshes one entry, and CalcEnable takes the first enabled pin as SelectedPin and sets Enabled
' and the demodulator's ForceDisable. Writes go the other way: the SelectedPin setter routes the
' chosen pin and releases the others, while SetEnable switches only the selected pin.
Imports DortaTor.Memory
Imports DortaTor.Memory.BitFields

Public Class AuxRefManager
    Inherits RefCommonManager

    Dim controlFunctionCode As UInt16 = 48
    Dim MpinsMgmt As MpinGroupManager
    Dim controlFunctionValue As New Dictionary(Of UInt16, UInt16) From {{0, 48}, {1, 49}, {2, 51}, {3, 52}} 'hardcode for now
    Dim enabledPins As New List(Of Boolean)

    Public Sub New(ByRef refinRef As refsContainer, i As UInt16, ByRef mpins As MpinGroupManager, ByRef bandRef As refsContainer)
        MyBase.New(refinRef, bandRef)

        Name = "AuxRef"

        ' A demodulator the base set up is dropped when HasAuxRefDemod says this reference has
        ' none, so CalcEnable leaves Demod alone.
        If HasDemod And Not HasAuxRefDemod() Then
            Children.Remove(Demod)
            HasDemod = False
        End If

        MpinsMgmt = mpins

        Index = i
        ' Set on the field, not the property, so construction writes no pins.
        _selectedpin = i
        ' IsPinEnabled and SetPinEnable compare against this code, so it must match Index
        ' before any pin is read or changed.
        controlFunctionCode = controlFunctionValue(Index)

        For Each pin In MpinsMgmt.Pins
            enabledPins.Add(IsPinEnabled(pin))
            AddHandler pin.OutputEnableUpdated, AddressOf PinChanged
            AddHandler pin.ControlFunctionUpdated, AddressOf PinChanged
        Next
    End Sub

    Private Sub CalcEnable()
        ' The first enabled pin wins: for enabledPins {False, True, True}, pin 1 is selected.
        ' SelectedPinChanged fires on every recalculation that finds a pin, even an unchanged one,
        ' and with no pin found _selectedpin keeps its last value.
        Dim pinIndex = enabledPins.FindIndex(Function(x) x = True)
        If pinIndex >= 0 Then
            Enabled = True
            _selectedpin = pinIndex
            NotifyPropertyChanged("SelectedPin")
            RaiseEvent SelectedPinChanged(SelectedPin)
        Else
            Enabled = False
        End If

        If HasDemod Then
            Demod.ForceDisable = Not Enabled
        End If
    End Sub

    Sub PinChanged(index As UInt16, value As UInt16)
        ' The event's index is a position in both enabledPins and MpinsMgmt.Pins, so the two lists
        ' must keep the order the constructor built.
        enabledPins(index) = IsPinEnabled(MpinsMgmt.Pins(index))
        CalcEnable()
    End Sub

    Function IsPinEnabled(ByRef pin As MpinManager)
        Return pin.OutputEnable = 0 And pin.ControlFunction = controlFunctionCode
    End Function

    Sub SetPinEnable(ByRef pin As MpinManager, state As Boolean)
        If state = True Then
            pin.OutputEnable = 0
            pin.ControlFunction = controlFunctionCode
        ElseIf IsPinEnabled(pin) Then
            pin.ControlFunction = 0
        End If
        enabledPins(pin.Index) = state
    End Sub

    Sub SetEnabled(index As UInt16)
        For i = 0 To enabledPins.Count - 1
            If i = index Then
                SetPinEnable(MpinsMgmt.Pins(i), True)
            Else
                SetPinEnable(MpinsMgmt.Pins(i), False)
            End If
        Next
    End Sub

    Protected Overrides Sub SetEnable(state As Boolean)
        SetPinEnable(MpinsMgmt.Pins(SelectedPin), state)
    End Sub

    Public Property Index As UInt16

    Public Event SelectedPinChanged(index As UInt16)

    Private _selectedpin As UInt16 = 0
    Public Property SelectedPin As UInt16
        Get
            Return _selectedpin
        End Get
        Set(value As UInt16)
            ' Assigning the current value does nothing, even when that pin is not enabled.
            If Not value = SelectedPin Then
                SetEnabled(value)
            End If
        End Set
    End Property
End Class
