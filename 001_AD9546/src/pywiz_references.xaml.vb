' Registers four reference controls and keeps the pairs A/AA and B/BB exclusive. Enabling AA or BB
' sets A or B to Receiver_Disable. Switching A or B to differential mode force-disables AA or BB,
' and any other mode clears that.
Partial Public Class pywiz_references
    Inherits base_pywiz

    Public Sub New()
        InitializeComponent()
        _children.Add(RefA.Name, RefA)
        _children.Add(RefAA.Name, RefAA)
        _children.Add(RefB.Name, RefB)
        _children.Add(RefBB.Name, RefBB)
    End Sub

    Public Sub RefAA_enabled() Handles RefAA.Enabled
        RefA.ReceiverMode = pywiz_reference.ModeEnum.Receiver_Disable
    End Sub

    Public Sub RefBB_enabled() Handles RefBB.Enabled
        RefB.ReceiverMode = pywiz_reference.ModeEnum.Receiver_Disable
    End Sub

    Public Sub RefA_modeChanged(ByVal mode As UShort) Handles RefA.ModeChanged
        RefAA.ForceDisable = (mode = RefPrimaryManager.ReceiverMode.Diff)
    End Sub

    Public Sub RefB_modeChanged(ByVal mode As UShort) Handles RefB.ModeChanged
        RefBB.ForceDisable = (mode = RefPrimaryManager.ReceiverMode.Diff)
    End Sub
End Class
