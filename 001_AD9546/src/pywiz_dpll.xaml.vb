' A WPF control that edits one channel's DPLL settings through six profile displays and one
' profile configurator, all registered in _children. Setting Channel passes the channel number to
' every child and rebuilds the feedback-enable property name. An input sync and a profile enable
' change both re-run the top-level solve, then raise a change notification for that name on
' TopRef. During SyncInputParameters, _muteUpdate makes AnyProfileEnabled report False until the
' sync and initial tab selection finish.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports DortaTor.Memory

Public Class pywiz_dpll

    Private input_solveTop As pyWizInputParam
    Private output_syncEdge As pyWizBitfieldParam

    Private _muteUpdate As Boolean
    Private _ch As UInt16
    Private _profileDisplays As Dictionary(Of String, pywiz_dpll_profile_display)
    Private _FeedbackEnableProperty As String

    Public Sub New()
        ' InitInputParams replaces this with the "SolveTop" parameter, so until then SolveTop has
        ' a non-null parameter to pass.
        input_solveTop = New pyWizInputParam(wizObj, "Temp", "0")

        _muteUpdate = False
        _ch = 0
        _profileDisplays = New Dictionary(Of String, pywiz_dpll_profile_display)

        ' Matches channel 0, the starting value of _ch.
        FeedbackEnableProperty = "Feedback0Enable"

        InitializeComponent()

        ' This runs after InitializeComponent because it creates these controls; the keys are
        ' control names, so a repeated name would throw on Add.
        For Each disp In {Profile0, Profile1, Profile2, Profile3, Profile4, Profile5}
            _profileDisplays.Add(disp.Name, disp)
            _children.Add(disp.Name, disp)
            AddHandler disp.EnableChanged, AddressOf ProfileEnableChanged
        Next

        _children.Add(ProfileConfigurator.Name, ProfileConfigurator)

        AddHandler ProfileConfigurator.ProfileAdded, AddressOf UpdateTabSelection

    End Sub

    Protected Overrides Sub InitOutputParams()
        Dim param As pyWizBitfieldParam

        ' Reads Channel when this runs, binding the output to that channel's fbdiv_sync_edge
        ' field.
        param = New pyWizBitfieldParam(Me, _apiRef.channel(Channel).distribution.fbdiv_sync_edge, "", "SyncEdge")
        _output_params.Add(param.Method, param)
        output_syncEdge = param
        output_syncEdge.BufferedValue = "1"

        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        input_solveTop = New pyWizInputParam(wizObj, "SolveTop", "0", False)

        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()

        MyBase.InitDisplayParams()
    End Sub

    Protected Sub SelectInitialTab()
        Dim validTabs As New List(Of TabItem)
        ' Picks the first tab whose display reports ObjInitialized and leaves the selection as it
        ' is when none does.
        For Each tab As TabItem In profileTabs.Items
            If CType(tab.Content, pywiz_dpll_profile_display).ObjInitialized Then
                validTabs.Add(tab)
            End If
        Next
        If validTabs.Count > 0 Then
            profileTabs.SelectedItem = validTabs(0)
        End If
    End Sub

    Public Overrides Sub SyncInputParameters()
        ' While muted, handlers fired during the sync see AnyProfileEnabled as False. The
        ' notification after unmuting lets bindings read the real value.
        _muteUpdate = True
        MyBase.SyncInputParameters()
        SolveTop()
        SelectInitialTab()
        _muteUpdate = False

        TopRef.NotifyPropertyChanged(FeedbackEnableProperty)
    End Sub

    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
    End Sub

    Public Property Channel As UInt16
        Get
            Return _ch
        End Get
        Set(ByVal value As UInt16)
            _ch = value
            For Each disp In _profileDisplays.Values
                disp.Channel = value
            Next
            ProfileConfigurator.Channel = value

            ' For example, Channel 2 gives "Feedback2Enable".
            FeedbackEnableProperty = "Feedback" + value.ToString() + "Enable"

        End Set
    End Property

    Public ReadOnly Property AnyProfileEnabled As Boolean
        Get
            If _muteUpdate Then
                Return False
            Else
                For Each disp In _profileDisplays.Values
                    If disp.Enable Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Get
    End Property

    Private Property FeedbackEnableProperty As String
        Get
            Return _FeedbackEnableProperty
        End Get
        Set(value As String)
            _FeedbackEnableProperty = value
        End Set
    End Property

    Protected Sub SolveTop()
        If TopRef.AllowUpdates Then
            UpdateWizInputParam(input_solveTop)
        End If
    End Sub

    Protected Sub ProfileEnableChanged()
        SolveTop()
        ProfileConfigurator.ClearUserInputErrorString()
        TopRef.NotifyPropertyChanged(FeedbackEnableProperty)
    End Sub

    Protected Sub UpdateTabSelection(ByVal index As UInt16)
        ' Values(index) takes the display at that position in insertion order, Profile0 to
        ' Profile5, so tab order must match it.
        profileTabs.SelectedIndex = index
        _profileDisplays.Values(index).SyncBandwidth()
    End Sub

End Class
