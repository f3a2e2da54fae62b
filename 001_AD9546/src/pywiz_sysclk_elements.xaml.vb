Partial Public Class pywiz_sysclk_elements
    Inherits base_pywiz

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(SystemClock.Name, SystemClock)
        ' These are the only two panels registered as children of this group.
        _children.Add(AuxiliaryDPLL.Name, AuxiliaryDPLL)
    End Sub
End Class
