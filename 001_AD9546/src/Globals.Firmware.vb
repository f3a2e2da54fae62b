' Shared flags and unit factors describing the AD9546 firmware, read through Globals. The helper
' functions compute capabilities from the flags on each call, so changing a flag changes what they
' return. Frequencies use MHz as the default unit.
Partial Public Class Globals
#Region "Firmware specific globals"
    '########Firmware-to-firmware #########'
    Public Shared PRODUCT_NAME As String = "AD9546"
    Public Shared MHz_to_Hz As Double = 1 * 10 ^ 6
    Public Shared Hz_to_MHz As Double = 1 / 10 ^ 6
    ''' <summary>
    ''' A value in Hz times this gives MHz, e.g. 2500000 Hz becomes 2.5.
    ''' </summary>
    Public Shared Hz_to_Default As Double = Hz_to_MHz
    Public Shared MHz_to_Default As Double = 1.0
    Public Shared HasDigitizedClocking As Boolean = True
    Public Shared HasAuxRefs As Boolean = True
    Public Shared NumAuxRefs As UInt16 = 4
    Public Shared IsAuxRefLegacy As Boolean = False
    Public Shared IsTdcLegacy As Boolean = False
    Public Shared HasExtTagging As Boolean = True
    Public Shared HasIntTagging As Boolean = True
    Public Shared HasAuxNcos As Boolean = True
    Public Shared HasTimeStamping As Boolean = True
    Public Shared Has1HzOperation As Boolean = True

    Public Shared Function HasDigitalRefs() As Boolean
        Return (HasAuxNcos Or HasDigitizedClocking)
    End Function

    Public Shared Function HasAuxRefDemod() As Boolean
        Return (HasExtTagging And Not IsAuxRefLegacy)
    End Function

    Public Shared Function HasFeedbackTags() As Boolean
        Return (HasExtTagging Or HasIntTagging)
    End Function

    Public Shared Function HasAnyTags() As Boolean
        Return HasFeedbackTags()
    End Function

    Public Shared Function IsAuxDpllLegacy() As Boolean
        Return Not HasDigitizedClocking
    End Function

    ''' <summary>
    ''' With the current flags this is False because IsTdcLegacy is False, while HasAuxRefDemod is
    ''' True.
    ''' </summary>
    Public Shared Function HasSlowModeBug() As Boolean
        Return IsTdcLegacy And Has1HzOperation
    End Function

    ''' <summary>
    ''' Evaluates to 1E-6, 1 Hz in MHz. It is set once, from Hz_to_Default declared above it.
    ''' </summary>
    Public Shared MinFrequency As Double = 1.0 * Hz_to_Default
    Public Shared HasDataCapture As Boolean = False

#End Region
End Class
