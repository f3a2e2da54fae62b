' Keeps this manager's enabled state in step with the bitfield of the container's valid register.
' The constructor names the manager and stores the container. It then adds a handler for the valid
' register's update event to EventConnections, sets frequency limits, and calls InitializeEvents.
' On each update, EnableBitfield copies the bitfield data into EnableBitfieldValue and Enabled.
' SetEnableBitfields writes Enabled back to the register.
Imports DortaTor.Memory
Imports DortaTor.Memory.Data
Imports DortaTor.Memory.Wpf
Imports DORMELIA.Evaluation

Public Class IutsManager : Inherits BaseManager
    Private apiRef As Dclk_IutsContainer
    Public Sub New(ByRef iutsRef As Dclk_IutsContainer)
        Name = "Iuts"
        Me.apiRef = iutsRef

        Me.ConfigureEventDictionary()

        Me.SetFreqLimits()
        Me.SetBitfieldLimits()

        Me.InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()

        EventConnections.Add(Me.apiRef.valid, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf EnableBitfield))
    End Sub

    Protected Sub SetBitfieldLimits()
    End Sub

    Public Sub SetFreqLimits()
        Me.FreqMin = 1 * Globals.Hz_to_MHz
        Me.FreqMax = 200000 * Globals.Hz_to_MHz
    End Sub

    Protected Overridable Shadows Sub EnableUpdated()

    End Sub

    Protected Overridable Sub SetEnableBitfields()
        ' Enabled is converted to UInt16 and written as hex text, so 1 is sent as "1".
        apiRef.valid.SetBitFieldValue(Hex(Convert.ToUInt16(Me.Enabled)))
    End Sub

    Private Sub EnableBitfield(reg As Register)
        Dim newValue As UInt16 = apiRef.valid.BitField.Data
        ' The backing value starts at 1, so a first update that reads 1 changes nothing unless
        ' ForceUpdate is set.
        If Not Me.EnableBitfieldValue = newValue Or ForceUpdate Then
            Me.EnableBitfieldValue = newValue
            Me.Enabled = newValue
            EnableUpdated()
        End If
    End Sub

    Private _enableBfValue As UInt16 = 1

    Public Property EnableBitfieldValue() As UInt16
        Get
            Return _enableBfValue
        End Get
        Set(value As UInt16)
            _enableBfValue = value
        End Set
    End Property

End Class
