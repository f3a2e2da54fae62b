Imports DORMELIA.Evaluation.Device
Imports DortaTor.Memory


Namespace Clock

    ''' <summary>
    ''' Represents a clock part hosted on the HSC-ADC-EVALC, the HSC-DAC-EVALB, or the DGTL-IO-EVALB.
    ''' </summary>
    ''' <remarks>The DORMELIA would figure out these values automatically based on the USB device information, 
    ''' and I assume the clock udb file. But the EVP is file-less and can currently display circuits for any
    ''' clock chip that it does or does not support. Instead of coding in the knowledge of devices, I have provided
    ''' these optional, easily annotated, bitfield properties.</remarks>
    Public Class ClockHscSpiDeviceInfo
        Inherits HscSpiDeviceInfo


#Region "Private Members"
        Dim _cvm As Global.Clock.Components.ViewModels.ClockViewModel = Nothing
#End Region


        ''' <summary>
        ''' All three properties are resolved once here, by name compared with =. A Nothing
        ''' BitFields makes FirstOrDefault throw ArgumentNullException.
        ''' </summary>
        Public Sub New(BitFields As IEnumerable(Of BitField),
                       LSBFirstBFName As String,
                       SDOActiveBFName As String,
                       InstructionLengthBFName As String)
            ' A name that matches no bit field leaves this property Nothing. If several bit fields
            ' share the name, the first one in BitFields wins. The same lookup rule applies to the
            ' next two lines.
            Me.LSBFirstBitField = BitFields.FirstOrDefault(Function(bf) bf.Name = LSBFirstBFName)
            Me.SDOActiveBitField = BitFields.FirstOrDefault(Function(bf) bf.Name = SDOActiveBFName)
            Me.InstructionLengthBitField = BitFields.FirstOrDefault(Function(bf) bf.Name = InstructionLengthBFName)
        End Sub


    End Class

End Namespace
