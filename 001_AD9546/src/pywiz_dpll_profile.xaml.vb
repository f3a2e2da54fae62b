Imports Microsoft.Practices.Prism.Mvvm
Imports System.Numerics
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Partial Public Class pywiz_dpll_profile
    Inherits base_pywiz

#Region "Properties"
    ''' <summary>
    ''' Keys are the mode values sent to the wizard. GetFeedbackSource checks 1 and 3, and 0 falls
    ''' to its default. There is no key 2.
    ''' </summary>
    Private _loopModes As Object = New ObjectModel.ObservableCollection(Of KeyValuePair(Of UShort, String))() From {
        New KeyValuePair(Of UShort, String)(DpllProfileManager.LoopModeType.Pbo, "Phase Buildout"),
        New KeyValuePair(Of UShort, String)(DpllProfileManager.LoopModeType.IntZd, "Internal Zero-Delay"),
        New KeyValuePair(Of UShort, String)(DpllProfileManager.LoopModeType.ExtZd, "External Zero-Delay")
    }
    Private _mode As UShort = 0

    Private _index As UShort = 0
    Private _ch As UShort = 0

    Private _profileItems As ICollectionView
    ''' <summary>
    ''' A list of comboboxitems for each input source
    ''' </summary>
    Private _sourceItems As ListCollectionView
    Private _feedbackIntItems As ICollectionView
    Private _feedbackExtItems As ICollectionView
    Private _tagModeItems As New ObjectModel.ObservableCollection(Of KeyValuePair(Of UShort, String))

    ''' <summary>
    ''' Each of these is replaced by a named parameter in InitInputParams. input_test keeps this
    ''' initial object when the chip is not TDC legacy.
    ''' </summary>
    Private input_lbw As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_mode As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_tagMode As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_source As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_feedback As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_solver As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_getIndex As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_xfer As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_test As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_execute As New pyWizInputParam(wizObj, "Temp", "0")

    Public Property Index As UShort
        Set(value As UShort)
            _index = value
        End Set
        Get
            Return _index
        End Get
    End Property

    Public Property Channel As UShort
        Set(value As UShort)
            _ch = value
        End Set
        Get
            Return _ch
        End Get
    End Property

    Public IsTdcLegacy As Boolean = False

#End Region

#Region "Events"

    Public Event ProfileAdded(Index As UShort)

#End Region

#Region "Methods"

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' InitInputParams and InitDisplayParams branch on this flag, so the registered parameters
        ' depend on its value when they run.
        IsTdcLegacy = Globals.IsTdcLegacy

        _children.Add(InputBandwidth.Name, InputBandwidth)

        NotifyPropertyChanged("HasExtTags")
        NotifyPropertyChanged("HasFeedbackTags")

    End Sub

    Protected Overrides Sub InitOutputParams()
        'no outputs are used, even internally, so nothing here
        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()

        ' name the parameters that would need to be set in order for this widget to be initialized to its actual value
        Dim ip = New pyWizInputParam(wizObj, "Bandwidth", InputBandwidth._default, False)
        _input_params.Add(ip.Method, ip)
        input_lbw = ip

        ip = New pyWizInputParam(wizObj, "EnableInput", "0", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_enable = ip

        ip = New pyWizInputParam(wizObj, "OperatingMode", "0", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_mode = ip

        ip = New pyWizInputParam(wizObj, "TagModeInput", "0", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_tagMode = ip

        'Combobox Tag Mode selection requires binding to INPC property
        Dim TagModeSelectionBinding As New Binding(ip.Method)
        TagModeSelectionBinding.Source = Me
        TagModeSelectionBinding.Mode = BindingMode.OneWayToSource
        TagModeSelection.SetBinding(Primitives.Selector.SelectedIndexProperty, TagModeSelectionBinding)

        ip = New pyWizInputParam(wizObj, "InputSource", "0", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_source = ip

        ip = New pyWizInputParam(wizObj, "FeedbackSource", "0", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_feedback = ip

        ip = New pyWizInputParam(wizObj, "Solve", "0", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_solver = ip

        ip = New pyWizInputParam(wizObj, "GetProfile", "", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_getIndex = ip

        ip = New pyWizInputParam(wizObj, "TransferProfile", "-1", False)
        ip.IsSilent = True
        _input_params.Add(ip.Method, ip)
        input_xfer = ip

        ip = New pyWizInputParam(wizObj, "TestAction", "-1", False)

        If IsTdcLegacy Then
            _input_params.Add(ip.Method, ip)
            input_test = ip
        Else
            ' TestAction is not registered on other chips. The notification makes bindings re-read
            ' TestAction, which then returns True.
            Me.NotifyPropertyChanged(ip.Method)
        End If

        ip = New pyWizInputParam(wizObj, "ExecuteAction", "0", False)

        ip.IsSilent = True
        If IsTdcLegacy Then
            _input_params.Add(ip.Method, ip)
        End If
        ' input_execute is set for every chip because ExecuteResolve reads it, although it is
        ' registered only for TDC legacy chips.
        input_execute = ip

        MyBase.InitInputParams()

    End Sub

    Protected Overrides Sub InitDisplayParams()
        'We need to display 'test' for TDC legacy code.
        If IsTdcLegacy Then
            Dim dp As pyWizInputParam
            ' This reuses the object registered in InitInputParams, so the lookup succeeds only if
            ' that ran earlier with the same flag value.
            dp = _input_params(input_test.Method)
            _display_params.Add(dp.Method, dp)
        End If
        MyBase.InitDisplayParams()

    End Sub

    ''' <summary>
    ''' A list's first item: collapsed so it cannot be picked from the dropdown, but selected so the
    ''' box starts on it. Each list needs its own, as an item can sit in only one list.
    ''' </summary>
    Private Shared Function NewEmptySourceItem() As PyWizComboBoxItem
        Dim item As New PyWizComboBoxItem()
        item.Visibility = Windows.Visibility.Collapsed
        item.IsSelected = True
        item.Content = "Select an Enabled Source"
        Return item
    End Function

    Protected Overrides Sub InitCollections()



        ' The local variables you populate are only to set other 'state' variables, if you can make the state variables an ObservableCollection
        ' of a specialized class, you could just populate those variables directly instead

        'Source and feedback are populated as separate dropdown lists

        Dim items As ObjectModel.ObservableCollection(Of PyWizComboBoxItem), item As PyWizComboBoxItem
        items = New ObjectModel.ObservableCollection(Of PyWizComboBoxItem)
        Dim empty_item As New PyWizComboBoxItem()
        empty_item.IsSelected = True
        empty_item.Content = "First Available"
        ' The placeholder gets no explicit Index. GetProfileIndex treats a negative Index as
        ' "First Available" and asks the wizard for a free profile instead.
        items = New ObjectModel.ObservableCollection(Of PyWizComboBoxItem)({empty_item})

        'To create profile list
        For i As Integer = 0 To 5
            item = New PyWizComboBoxItem()
            item.Name = "dpllProfTarget_" + i.ToString
            item.Content = "Profile " + i.ToString
            item.Index = i
            item.Style = Me.Resources("PyWizProfileComboBoxItem")
            items.Add(item)
        Next i

        _profileItems = CollectionViewSource.GetDefaultView(items)
        Me.NotifyPropertyChanged("TargetProfilesList")

        'Initialize list for Source Inputs
        Dim sources As DortaTor.Memory.BitFields.EnumUISettings
        empty_item = NewEmptySourceItem()
        sources = _apiRef.channel(Channel).profile(Index).source_path.BitField.UISettings
        items = New ObjectModel.ObservableCollection(Of PyWizComboBoxItem)({empty_item})
        ' A name is listed only if its key also appears as a value in the source field's UI
        ' settings. Exit For stops at the first match, so each name is added once.
        For Each namePair In _chipManager.Channels(Channel).Dpll.Profiles(0)._sourceNameDict
            For Each uiItem As DortaTor.Memory.BitFields.EnumUISettingsItem In sources.Items
                If namePair.Key = uiItem.Value Then
                    item = New PyWizComboBoxItem()
                    item.Name = "dpllProfSrc_" + namePair.Key.ToString()
                    item.Content = namePair.Value
                    item.Index = namePair.Key
                    item.DataContext = TopRef
                    ' The binding path is the display name plus "Enable" on TopRef, so the item's
                    ' enabled state follows only a TopRef property with exactly that name.
                    item.SetBinding(IsEnabledProperty, New Binding(item.Content + "Enable"))
                    item.Style = Me.Resources("PyWizProfileComboBoxItem")
                    items.Add(item)
                    ' The view sorts by Catagory and Content, and Refresh re-applies that order
                    ' when an item's enabled state changes.
                    AddHandler item.IsEnabledChanged, AddressOf SourceIsEnabledChanged 'Need to update ListCollection View when items are enabled.
                    Exit For

                End If

            Next uiItem
        Next namePair
        ' When you assign your new list of objects to the ObservableCollection, the view should automatically be updated

        _sourceItems = CollectionViewSource.GetDefaultView(items)
        _sourceItems.SortDescriptions.Add(New System.ComponentModel.SortDescription("Catagory", System.ComponentModel.ListSortDirection.Ascending))
        _sourceItems.SortDescriptions.Add(New System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending))

        Me.NotifyPropertyChanged("InputSourcesList")
        '' get the list of feedback options to load into the feedback source list
        sources = _apiRef.channel(Channel).profile(Index).zero_delay_path_internal.BitField.UISettings
        empty_item = NewEmptySourceItem()
        items = New ObjectModel.ObservableCollection(Of PyWizComboBoxItem)({empty_item})
        For Each uiItem As DortaTor.Memory.BitFields.EnumUISettingsItem In sources.Items
            item = New PyWizComboBoxItem()
            item.Name = "dpllProfIntFbSrc_" + uiItem.Value.ToString()
            Dim uiItemValue As ULong
            ' Shifting the channel left by 3 adds channel × 8, so value 2 on channel 1 looks up
            ' key 10. A key missing from _intFbNameDict throws here while the list is being built.
            uiItemValue = uiItem.Value + (_ch << 3) 'use the uiItem value and bitwise shift channel to convert to register address. (binary addition) 

            item.Content = TopRef._intFbNameDict(uiItemValue)
            item.Index = uiItem.Value
            item.DataContext = TopRef
            ' Odd values are always hidden and disabled. Only even values get an enable binding to
            ' TopRef.
            If Convert.ToBoolean(uiItem.Value Mod 2) Then
                item.Visibility = Windows.Visibility.Collapsed
                item.IsEnabled = False
            Else
                item.SetBinding(IsEnabledProperty, New Binding(item.Content + "Enable"))
            End If

            item.Style = Me.Resources("PyWizProfileComboBoxItem")
            items.Add(item)
        Next uiItem
        ' When you assign your new list of objects to the ObservableCollection, the view should automatically be updated
        _feedbackIntItems = CollectionViewSource.GetDefaultView(items)
        Me.NotifyPropertyChanged("InternalFeedbackSourcesList")

        sources = _apiRef.channel(Channel).profile(Index).zero_delay_path_external.BitField.UISettings
        empty_item = NewEmptySourceItem()
        items = New ObjectModel.ObservableCollection(Of PyWizComboBoxItem)({empty_item})

        For Each namePair In _chipManager.Channels(Channel).Dpll.Profiles(0)._extFbNameDict
            For Each uiItem As DortaTor.Memory.BitFields.EnumUISettingsItem In sources.Items

                If namePair.Key = uiItem.Value Then
                    item = New PyWizComboBoxItem()
                    item.Name = "dpllProfExtFbSrc_" + namePair.Key.ToString()
                    item.Content = namePair.Value
                    item.Index = namePair.Key
                    item.DataContext = TopRef
                    item.SetBinding(IsEnabledProperty, New Binding(item.Content + "Enable"))
                    item.Style = Me.Resources("PyWizProfileComboBoxItem")
                    items.Add(item)
                    Exit For
                End If

            Next uiItem
        Next namePair
        ' When you assign your new list of objects to the ObservableCollection, the view should automatically be updated
        _feedbackExtItems = CollectionViewSource.GetDefaultView(items)
        Me.NotifyPropertyChanged("ExternalFeedbackSourcesList")

        ' Tag modes for the tag mode box, from the profile's tag mode field.
        sources = _apiRef.channel(Channel).profile(Index).tag_mode.BitField.UISettings
        For Each uiItem As DortaTor.Memory.BitFields.EnumUISettingsItem In sources.Items
            _tagModeItems.Add(New KeyValuePair(Of UShort, String)(uiItem.Value, uiItem.DisplayName))
        Next uiItem
        Me.NotifyPropertyChanged("TagModesList")

        MyBase.InitCollections()

    End Sub

    Public Overrides Sub LoadOutputParameters()

        ' Call the base method first, but just to follow the convention of initializing the parameters from the buffered value
        MyBase.LoadOutputParameters()

    End Sub

    Protected Sub CheckConfigurationErrors()
        If Me.InError Then
            TopRef.ManageErrorDisplay()
        End If

    End Sub

    'Note: The following four methods are used to verify selected sources
    'for input and feedback.  This reduces code by having a subfunction
    'for each combination of input/feedback sources the selects are used to
    'access a common selection method.

    Protected Function GetInputSource() As Integer
        ' SelectedItem must not be Nothing here, and SourceChanged puts an empty box back on
        ' position 0. AddProfile reports "no selection" for the placeholder only if its Index is
        ' negative.
        Return CType(InputSource.SelectedItem, PyWizComboBoxItem).Index

    End Function


    Protected Function GetInternalZeroDelayFeedback() As Integer
        Return CType(IntFbSource.SelectedItem, PyWizComboBoxItem).Index

    End Function


    Protected Function GetExternalZeroDelayFeedback() As Integer
        Return CType(ExtFbSource.SelectedItem, PyWizComboBoxItem).Index

    End Function


    Protected Function GetFeedbackSource() As Integer
        Select Case Me.OperatingMode
            Case DpllProfileManager.LoopModeType.IntZd  '''''internal zero delay mode 
                Return GetInternalZeroDelayFeedback()
            Case DpllProfileManager.LoopModeType.ExtZd  '''''external zero delay mode
                Dim feedback_Path = GetExternalZeroDelayFeedback()
                Dim input_path = GetInputSource()
                ' Mod binds tighter than +, so the second test is feedback = 4 + ((input Mod 9)
                ' Mod 6). For example, input 2 and input 11 both give 6. A feedback path equal to
                ' the input or to this value returns -2, which fails the >= 0 check in AddProfile
                ' and shows the source selection message.
                If (feedback_Path = input_path) Or (feedback_Path = 4 + (input_path Mod 9) Mod 6) Then
                    Return -2  '''''EC error
                Else
                    Return feedback_Path
                End If
            Case Else
                ' Every mode other than 1 and 3 sends 15 as the feedback path.
                Return 15  ''''for PBO mode  '''''for DCO mode
        End Select
    End Function

    Protected Function GetProfileIndex() As Integer
        Dim item_selected As PyWizComboBoxItem = CType(Target.SelectedItem, PyWizComboBoxItem)
        If item_selected.Index < 0 Then
            'get first profile with active_status = 0   
            UpdateWizInputParam(input_getIndex)
            ' A negative value here tells AddProfile that no profile is free.
            Return Convert.ToInt16(input_getIndex.BufferedValue)
        Else
            Return item_selected.Index
        End If


    End Function

    Public Sub ClearUserInputErrorString()
        UserInputErrorDisplay = ""
        Me.NotifyPropertyChanged("UserInputErrorDisplay")
    End Sub

    Protected Sub SetNoProfilesErrorString()
        UserInputErrorDisplay = "There are no available profiles. " &
            "Please disable a configured profile or select a profile to overwrite."
        Me.NotifyPropertyChanged("UserInputErrorDisplay")
    End Sub

    Protected Sub SetSourceSelectionErrorString()
        UserInputErrorDisplay = "Please make a selection for all frequency sources before adding a profile."
        Me.NotifyPropertyChanged("UserInputErrorDisplay")
    End Sub

    Private Sub AddProfile(sender As Object, e As RoutedEventArgs)


        'Resets input/output based on current settings
        Dim inSource As Integer = GetInputSource()      'inp_source_path
        Dim feedbackSource = GetFeedbackSource()    'gets feedback/output

        Dim mode = OperatingMode
        'error Source Not Selected
        If ((inSource >= 0) And (feedbackSource >= 0)) Then
            ClearUserInputErrorString()

            'reset the state of the disabled mode
            input_enable.Value = "0"
            UpdateWizInputParam(input_enable)

            'pass in values
            input_mode.Value = mode.ToString
            UpdateWizInputParam(input_mode)
            input_source.Value = inSource.ToString
            UpdateWizInputParam(input_source) 'ppl_mode
            input_feedback.Value = feedbackSource.ToString
            UpdateWizInputParam(input_feedback)

            'enable and solve                
            input_enable.Value = "1"
            UpdateWizInputParam(input_enable)
            ReadWizInputParam(input_solver)

            'fail condition on solver
            If input_solver.BufferedValue <> "0" Then
                'Call TestAction if TDC legacy chip
                If IsTdcLegacy Then
                    ' input_test is registered only for TDC legacy chips, so this call is limited
                    ' to that case.
                    UpdateWizInputParam(input_test)
                End If
                TopRef.ManageErrorDisplay()
            Else

                'grab the indexs
                Dim profIndex As Integer
                profIndex = GetProfileIndex()
                'verify enabled profile
                If profIndex < 0 Then
                    SetNoProfilesErrorString()
                Else
                    'save the profile at that index
                    input_xfer.Value = profIndex.ToString()
                    UpdateWizInputParam(input_xfer)

                    TopRef.ManageInputUpdate()
                    TopRef.ManageErrorDisplay()


                    'notify listeners which profile was added on this channel
                    RaiseEvent ProfileAdded(profIndex)
                End If

            End If
        Else
            SetSourceSelectionErrorString()

        End If
        'reset the state of the disabled mode
        input_enable.Value = "0"
        UpdateWizInputParam(input_enable)

    End Sub

    Private Sub ExecuteResolve(sender As Object, e As RoutedEventArgs)
        ReadWizInputParam(input_execute)
        TopRef.ManageInputUpdate()
        ' Resolve reads ExecuteAction and refreshes the inputs, then follows the same steps as Add
        ' Profile.
        AddProfile(sender, e)
    End Sub

#End Region

    Private Sub SourceChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim comboBox As System.Windows.Controls.ComboBox = CType(sender, ComboBox)
        ' An empty selection is forced back to the placeholder so the Get... casts never see
        ' Nothing.
        If comboBox.SelectedIndex = -1 Then
            comboBox.SelectedIndex = 0
        End If
        ' Position 0 is the placeholder, and only a real choice clears the error text.
        If Not (comboBox.SelectedIndex = 0) Then
            ClearUserInputErrorString()
        End If
        Me.CheckConfigurationErrors()
    End Sub

    Private Sub InputChanged(sender As Object, e As SelectionChangedEventArgs)

        Me.CheckConfigurationErrors()
    End Sub

    Protected Sub SyncBandwidth(valueRef As String) Handles InputBandwidth.Sync
        input_lbw.Value = valueRef
        UpdateWizInputParam(input_lbw)
    End Sub

    Private Sub SourceIsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        _sourceItems.Refresh()
    End Sub

    Private Sub ProfileSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim comboBox As System.Windows.Controls.ComboBox = CType(sender, ComboBox)
        ' Choosing "First Available" at position 0 leaves any error text in place.
        If Not (comboBox.SelectedIndex = 0) Then
            ClearUserInputErrorString()
        End If
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            ' always enabled
            Return True
        End Get
        Set(value As Boolean)
            ' always enabled
        End Set
    End Property

    Public Property OperatingMode As UShort
        Get
            Return _mode
        End Get
        Set(value As UShort)
            _mode = value
            Me.NotifyPropertyChanged("OperatingMode")
        End Set
    End Property

    'Tag mode follows standard property set/get syntax
    Public Property TagModeInput As Integer
        Get
            Return Convert.ToInt32(Me.input_tagMode.Value)
        End Get
        Set(value As Integer)
            input_tagMode.Value = value.ToString
            UpdateWizInputParam(input_tagMode)
        End Set
    End Property

    Public Property UserInputErrorDisplay As String = ""

    Public Property HasExtTags As Boolean = Globals.HasExtTagging
    Public Property HasFeedbackTags As Boolean = Globals.HasAnyTags

    ReadOnly Property TestAction As Boolean
        Get
            If IsTdcLegacy Then
                Return _int2boolDict(input_test.BufferedValue)
            Else
                Return True
            End If

        End Get
    End Property

    ReadOnly Property TargetProfilesList As ICollectionView
        Get
            Return _profileItems
        End Get
    End Property

    ReadOnly Property InputSourcesList As ICollectionView
        Get
            Return _sourceItems
        End Get
    End Property

    ReadOnly Property InternalFeedbackSourcesList As ICollectionView
        Get
            Return _feedbackIntItems
        End Get
    End Property

    ReadOnly Property ExternalFeedbackSourcesList As ICollectionView
        Get
            Return _feedbackExtItems
        End Get
    End Property

    ReadOnly Property TagModesList As ObjectModel.ObservableCollection(Of KeyValuePair(Of UShort, String))
        Get
            Return _tagModeItems
        End Get
    End Property

    ReadOnly Property LoopModeList As ObjectModel.ObservableCollection(Of KeyValuePair(Of UShort, String))
        Get
            Return _loopModes
        End Get
    End Property
End Class
