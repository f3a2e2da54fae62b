' Builds the panel for one auxiliary DPLL profile of the Dclk domain, selected by Index. The panel
' sets the profile's frequency source, enable, numerator and denominator. The Init overrides
' register bitfield output params on Profile(_index) and the InputSource, Enable and FreqDisplay
' input params in the base class dictionaries. They also keep typed references for the properties
' below. InitCollections fills the source combo list. Each Init method reads _index when it runs,
' which is 0 by default. Setters push values through UpdateWizInputParam, and getters read
' BufferedValue.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DortaTor.Memory.BitFields

Partial Class pywiz_auxdpll_source : Inherits base_pywiz
    Private _index As UInt16 = 0

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts as a view over an empty collection, so InputSourcesList never returns Nothing before
    ''' InitCollections replaces it.
    ''' </summary>
    Private _sourceItems As ICollectionView = CollectionViewSource.GetDefaultView(New ObservableCollection(Of PyWizComboBoxItem))

    Private enableParam As pyWizBitfieldParam

    Private sourceParam As pyWizBitfieldParam

    Private numeratorParam As pyWizBitfieldParam

    Private denominatorParam As pyWizBitfieldParam


    Protected Overrides Sub InitOutputParams()
        Dim param As pyWizBitfieldParam

        ' Each method string passed here equals the name of the read-only property below that
        ' returns OutputReturn of the same param, for example "Numerator" and Numerator.
        param = New pyWizBitfieldParam(Me, _apiRef.Dclk.Domain.Profile(_index).enable, wizObj, "EnableOutput")
        _output_params.Add(param.Method, param)
        enableParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.Dclk.Domain.Profile(_index).freq_source, wizObj, "InputSourceOutput")
        _output_params.Add(param.Method, param)
        sourceParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.Dclk.Domain.Profile(_index).num, wizObj, "Numerator")
        _output_params.Add(param.Method, param)
        numeratorParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.Dclk.Domain.Profile(_index).den, wizObj, "Denominator")
        _output_params.Add(param.Method, param)
        denominatorParam = param

        MyBase.InitOutputParams()
    End Sub

    ''' <summary>
    ''' Reassigned in InitInputParams to the param registered under "InputSource"; until then reads
    ''' go to this unregistered instance.
    ''' </summary>
    Private input_source As New pyWizInputParam(wizObj, "Temp", "0")

    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")

    Protected Overrides Sub InitInputParams()
        Dim param As pyWizInputParam

        ' The default source index is 31. InitCollections binds IsEnabled only for values below
        ' 31, so if 31 is listed, the default item stays selectable whatever the state of the
        ' other panels.
        param = New pyWizInputParam(wizObj, "InputSource", "31")
        _input_params.Add(param.Method, param)
        input_source = param

        param = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(param.Method, param)
        input_enable = param
        MyBase.InitInputParams()
    End Sub

    Private display_freq As New pyWizInputParam(wizObj, "Temp", "0")

    Protected Overrides Sub InitDisplayParams()
        Dim param As pyWizInputParam

        param = New pyWizInputParam(wizObj, "FreqDisplay", "0")
        _display_params.Add(param.Method, param)
        display_freq = param
        MyBase.InitDisplayParams()
    End Sub

    Protected Overrides Sub InitCollections()
        Dim profEnumUI As EnumUISettings
        Dim item As EnumUISettingsItem

        Dim sourceItem As PyWizComboBoxItem
        Dim items As New ObservableCollection(Of PyWizComboBoxItem)

        ' An item is created only for a source that appears both in the name dictionary of channel
        ' 0, DPLL profile 0, and among this bitfield's UI enum values. List order follows the name
        ' dictionary.
        profEnumUI = _apiRef.Dclk.Domain.Profile(_index).freq_source.BitField.UISettings
        items = New ObservableCollection(Of PyWizComboBoxItem)

        For Each entry As KeyValuePair(Of UInt16, String) In _chipManager.Channels(0).Dpll.Profiles(0)._sourceNameDict
            For Each item In profEnumUI.Items
                ' Exit For keeps one item per name entry even when the UI enum repeats a value.
                If entry.Key = item.Value Then
                    sourceItem = New PyWizComboBoxItem()
                    sourceItem.Name = "AuxDPLLsrc_" & entry.Key.ToString
                    sourceItem.Content = entry.Value
                    sourceItem.Index = entry.Key
                    ' Values below 31 are enabled only while the TopRef property named display
                    ' name + "Enable" is true. For example, an entry shown as X binds to XEnable.
                    If item.Value < 31 Then
                        sourceItem.DataContext = TopRef
                        sourceItem.SetBinding(IsEnabledProperty, New Binding(sourceItem.Content + "Enable"))
                    End If
                    sourceItem.Style = Me.Resources.Item("PyWizProfileComboBoxItem")
                    items.Add(sourceItem)
                    Exit For
                End If
            Next item
        Next entry


        _sourceItems = CollectionViewSource.GetDefaultView(items)
        ' The view is replaced rather than refilled, so anything bound to InputSourcesList needs
        ' this notification to see the new list.
        NotifyPropertyChanged("InputSourcesList")
        MyBase.InitCollections()
    End Sub
    Public Overrides Sub LoadOutputParameters()
        ' When the panel is disabled, only the enable bitfield is loaded here, ahead of the base
        ' load. When enabled, loading is left to the base call.
        If Enable = False Then
            enableParam.Load()

        End If

        MyBase.LoadOutputParameters()
    End Sub
    Public Property Index() As UInt16
        Get
            Return _index
        End Get
        Set(ByVal value As UInt16)
            _index = value
        End Set
    End Property
    ''' <summary>
    ''' A cleared selection (SelectedIndex -1) snaps back to the first item. This happens, for
    ''' example, when InputSource returns the empty item that is not in the list.
    ''' </summary>
    Private Sub SourceChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim senderCmb As ComboBox

        senderCmb = CType(sender, ComboBox)
        If senderCmb.SelectedIndex = -1 Then
            senderCmb.SelectedIndex = 0
        End If
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            Dim boolReturn As Boolean
            boolReturn = MyBase.Enable
            Try
                ' A buffered value with no key in _int2boolDict reads as disabled instead of
                ' throwing.
                boolReturn = boolReturn And _int2boolDict(input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
                boolReturn = False
            End Try
            Return boolReturn
        End Get
        Set(value As Boolean)
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
        End Set
    End Property
    Public Property InputSource As PyWizComboBoxItem
        Get
            Dim srcIndex As UShort
            Dim returnItem As New PyWizComboBoxItem

            ' Convert.ToUInt16 throws if the buffered value is not a whole number from 0 to 65535.
            srcIndex = Convert.ToUInt16(input_source.BufferedValue)

            ' The whole list is scanned, so a later item with the same Index wins. With no match,
            ' a new empty item is returned rather than Nothing.
            For Each entry As PyWizComboBoxItem In _sourceItems
                If entry.Index = srcIndex Then
                    returnItem = entry
                End If
            Next entry
            Return returnItem
        End Get
        Set(value As PyWizComboBoxItem)
            ' Stores the item's Index as text, so value must not be Nothing.
            input_source.Value = value.Index.ToString()
            UpdateWizInputParam(input_source)
        End Set
    End Property
    Public ReadOnly Property EnableOutput As String
        Get
            Return OutputReturn(enableParam)
        End Get
    End Property
    Public ReadOnly Property InputSourceOutput As String
        Get
            Return OutputReturn(sourceParam)
        End Get
    End Property
    Public ReadOnly Property Numerator As String
        Get
            Return OutputReturn(numeratorParam)
        End Get
    End Property
    Public ReadOnly Property Denominator As String
        Get
            Return OutputReturn(denominatorParam)
        End Get
    End Property
    Public ReadOnly Property FreqDisplay As String
        Get
            ' Returned as buffered, without going through OutputReturn like the four bitfield
            ' outputs.
            Return display_freq.BufferedValue
        End Get
    End Property

    Public ReadOnly Property InputSourcesList As ICollectionView
        Get
            Return _sourceItems
        End Get
    End Property
End Class
