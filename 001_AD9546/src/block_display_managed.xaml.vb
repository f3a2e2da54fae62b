Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
''' <summary>
''' Interaction logic for block_display.xaml
''' This class provides a substitute functionality for the DIO block 
''' Go to the baseDisplay class for additional inherited params
''' </summary>
''' <remarks></remarks>
Public Class block_display_managed
    Inherits baseDisplay
    ''' <summary>
    ''' Used until SetManager supplies the block's manager.
    ''' </summary>
    Dim Manager As New BaseManager()

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
        block.Focusable = True 'Handle key strokes based in PreviewKeyDown event. General Keyboard control not enabled.
        block.IsReadOnly = False
        block.Foreground = Media.Brushes.Blue

        Me._powerbf = {"NA"}

    End Sub
    ''' <summary>
    ''' Call once per control. Handlers on an earlier manager are not removed.
    ''' </summary>
    Public Sub SetManager(ByRef mgmt As BaseManager)
        Manager = mgmt
        AddHandler Manager.FreqChanged, AddressOf FrequencyUpdated
        AddHandler Manager.EnableChanged, AddressOf EnableChanged
    End Sub
    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to interface." + Chr(13) +
                                         "Ctrl + Click for auto power on." + Chr(13) +
                                         "Press Enter to latch freq input." + Chr(13) +
                                         "Freq range: " + displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0)
    End Sub
    ''' <summary>
    ''' Power state lives in Manager.Enabled, so reading it back returns False while the manager is
    ''' force-disabled.
    ''' </summary>
    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i As Integer = 0) 'handles mgr value (after sync)
        Manager.Enabled = [bool]
    End Sub
    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0)
        Return Manager.Enabled
    End Function

#Region "Frequency Input"
    ''' <summary>
    ''' Writes go through UserFreq, so the manager decides Freq, and reading back may not match what
    ''' was typed.
    ''' </summary>
    Public Overrides Property FrequencyInput As String
        Get
            Return Manager.Freq
        End Get
        Set(ByVal value As String)
            Manager.UserFreq = GetUserInput(value)
        End Set
    End Property
#End Region
    ''' <summary>
    ''' The name of the input this display stands for, e.g. "IUTS".
    ''' </summary>
    Public Property DesignationLabel As String
    ''' <summary>
    ''' Only Enter commits the typed text to the manager.
    ''' </summary>
    Protected Overrides Sub divVal_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles block.KeyDown
        If e.Key = Input.Key.Return Then
            FrequencyInput = block.Text
        End If
    End Sub
End Class
