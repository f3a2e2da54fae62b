Partial Public Class pywiz_references
    Inherits base_pywiz

    Public Sub New()
        InitializeComponent()
        _children.Add(RefA.Name, RefA)
        _children.Add(RefAA.Name, RefAA)
        _children.Add(RefB.Name, RefB)
        _children.Add(RefBB.Name, RefBB)
    End Sub

    ''' <summary>
    ''' Enabling a secondary reference switches off its primary's receiver.
    ''' </summary>
    Public Sub RefAA_enabled() Handles RefAA.Enabled
        RefA.ReceiverMode = pywiz_reference.ModeEnum.Receiver_Disable
    End Sub

    Public Sub RefBB_enabled() Handles RefBB.Enabled
        RefB.ReceiverMode = pywiz_reference.ModeEnum.Receiver_Disable
    End Sub

    ''' <summary>
    ''' Mode 1 force-disables the paired secondary; any other mode releases it.
    ''' </summary>
    Public Sub RefA_modeChanged(ByVal mode As UShort) Handles RefA.ModeChanged
        Dim _fdmode As Boolean = mode = 1
        RefAA.ForceDisable = _fdmode
    End Sub

    Public Sub RefB_modeChanged(ByVal mode As UShort) Handles RefB.ModeChanged
        Dim _fdmode As Boolean = mode = 1
        RefBB.ForceDisable = _fdmode
    End Sub
End Class
