#Region " Imports "

Imports DortaTor.Common
Imports DortaTor.Memory

#End Region ' Imports

Namespace Clock

    Partial Public Class ClockDevice
        Implements IClockDevice


#Region " Constructors "


#End Region ' Constructors


#Region " Properties "


        ''' <summary>
        ''' Provides acess to the Clock Configuration bitfields
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BitFields() As IEnumerable(Of BitField) Implements IClockDevice.BitFields
            Get
                ' Read from the memory map on every call, so callers see the current map and not a
                ' snapshot.
                Return _vm.MemoryMap.BitFieldMap.MapItems
            End Get
        End Property

        ''' <summary>
        ''' Provides acess to the Clock Configuration registers
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Registers() As IEnumerable(Of Register) Implements IClockDevice.Registers
            Get
                Return _vm.MemoryMap.RegisterMap.MapItems
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the pin fields referencing the Clock Controllers ports
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Pins() As IEnumerable(Of DortaTor.Hardware.Ports.IPinField) Implements IClockDevice.Pins
            Get
                ' An empty mapped group list falls back to every defined pin group.
                With _vm
                    ' Use the mapped groups if available || else use all defined groups
                    If _vm.GpioProtocol.MappedGroups.Count <> 0 _
                        Then Return .GpioProtocol.MappedGroups _
                        Else Return .GpioProtocol.PinGroups
                End With
            End Get
        End Property


        Public Function GetRegisters(ByVal field As BitField) As IEnumerable(Of Register) Implements IClockDevice.GetRegisters

            ' Any exception gives an empty list. Callers cannot tell a
            ' failure apart from a field with no registers.
            Try
                Return New DortaTor.Memory.Enumerables.MapComponentContextEnumerable(Of DortaTor.Memory.Register)(
                    field)

            Catch ex As Exception
                ' If the field's target binding is not to a register (a site), then this error will occur
                ' Return an empty collection.
                Return New List(Of DortaTor.Memory.Register)
            End Try

        End Function


        Public Function GetBitFields(ByVal register As Register) As IEnumerable(Of BitField) Implements IClockDevice.GetBitFields

            ' Any exception gives an empty list, so a failure looks the same as a register with no
            ' bitfields.
            Try
                Return New DortaTor.Memory.Enumerables.MapComponentContextEnumerable(Of DortaTor.Memory.BitField) _
                    (register)

            Catch ex As Exception
                ' If the bitfield does not belong to a register (a site), then this error will occur
                ' Return an empty collection.
                Return New List(Of DortaTor.Memory.BitField)
            End Try

        End Function


#End Region


#Region " Methods "

#Region " Serial Communication "


        Public Function DetectSerialProtocol() As Boolean Implements IClockDevice.DetectSerialProtocol

            ' Detection can switch the active register protocol and, under SPI, write register 0.
            Return _SerialBusTester.DetectProtocol

        End Function

        Public Function TestSerialCommunication() As Boolean Implements IClockDevice.TestSerialCommunication

            Return _SerialBusTester.VerifyCommunication

        End Function

#End Region '  Serial Communication


        Public Sub ReadRegister(ByRef Register As DortaTor.Common.IRegister) Implements IClockDevice.ReadRegister

            ' The controller fills in the data of the passed register object.
            _vm.Controller.ReadRegister(Register)

        End Sub

        Public Sub WriteRegister(ByVal Register As DortaTor.Common.IRegister) Implements IClockDevice.WriteRegister

            _vm.Controller.WriteRegister(Register)

        End Sub


#End Region

    End Class

End Namespace
