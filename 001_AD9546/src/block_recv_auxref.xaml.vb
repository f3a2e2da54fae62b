Public Class block_recv_auxref

    Private Manager As AuxRefManager

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub SetManager(ByRef mgmt As AuxRefManager)
        Manager = mgmt
    End Sub

    Protected Overrides Sub Update_tooltip()
        Dim _message As String = "Click to toggle auxiliary reference enable." & vbCr
        ' The demodulator hint appears only when the part has one, matching the Ctrl branch in
        ' _togglepower.
        If Globals.HasAuxRefDemod() Then
            _message += "Ctrl + Click to toggle demodulator enable." & vbCr
        End If
        _message += "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
        ToolTip = _message
    End Sub

    Protected Overrides Sub _togglepower()
        ' Ctrl+click goes to the demodulator only when it exists. Otherwise any click toggles
        ' through the manager, which handles the enable state of all references.
        If My.Computer.Keyboard.CtrlKeyDown And Globals.HasAuxRefDemod Then
            Manager.Demod.ToggleEnable()
        Else
            'send command to manager to ensure all refs are disabled
            Manager.ToggleEnable()
        End If
    End Sub

End Class
