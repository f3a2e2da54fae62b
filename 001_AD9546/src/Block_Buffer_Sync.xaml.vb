' A receiver block controls two bitfields with one click handler. A plain click toggles the first
' (index 0), and a Ctrl+click toggles the second (index 1). Each toggle reads the current logical
' state through bitfield_to_power and writes its negation. Index 0 uses the inherited
' _pdActiveLogic flag, and index 1 uses _pdActiveLogic1, which is exposed as _pdlogic1.
Imports System
Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports DortaTor.Common
Imports vb = Microsoft.VisualBasic



''' <summary>
''' Synthesizer Receiver
''' </summary>
Partial Public Class block_buffer_sync
    Inherits baseBuffer

#Region "Public State Properties"

    ''' <summary>
    ''' Active-logic flag for the second bitfield (index 1). When True, a raw bit of 0 reads as on.
    ''' </summary>
    Protected _pdActiveLogic1 As Boolean = True

#End Region

#Region "Other Attributes"
#End Region


#Region "Constructor"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects

        Me.RenderView(Me.MainCanvas)

        Me.block.ToolTip = "Click to toggle receiver power state." & vb.ControlChars.Cr &
                           "Ctrl + Click to toggle Sync Enable."
        Me.chan_no.ToolTip = "Click to toggle receiver power state." & vb.ControlChars.Cr &
                             "Freq range: " & Me._fmin.ToString & "-" & Me._fmaxLimit.ToString & " MHz"
    End Sub
#End Region

#Region "Public Properties"
#End Region

#Region "Methods"

    Protected Overrides Sub _togglepower()
        ' Ctrl is sampled when the toggle runs, so one handler serves both bitfields.
        If My.Computer.Keyboard.CtrlKeyDown Then
            power_to_bitfield(Not bitfield_to_power(1), 1)
        Else
            power_to_bitfield(Not bitfield_to_power(0), 0)
        End If
    End Sub

    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        Dim _powerbit As Boolean
        Dim _activeLogic As Boolean

        _powerbit = CBool((DevCommWrapper.GetBitfieldValueBuffer(Me._powerbf(_i))))

        ' Any index other than 0 falls back to the second flag.
        If _i = 0 Then
            _activeLogic = Me._pdActiveLogic
        Else
            _activeLogic = Me._pdActiveLogic1
        End If

        ' With active logic set, the raw bit is inverted: a raw 1 returns False and a raw 0
        ' returns True.
        If _activeLogic Then
            _powerbit = Not _powerbit
        End If

        Return _powerbit

    End Function

    Public Property _pdlogic1 As Boolean
        Get
            Return Me._pdActiveLogic1
        End Get
        Set(value As Boolean)
            Me._pdActiveLogic1 = value
        End Set
    End Property

#End Region
End Class
