' A wizard page for choosing the aux DPLL input source. Its Init overrides register one output
' bitfield parameter on closed_src_path, an "InputSource" input parameter and a "FreqDisplay"
' display parameter in the base class collections, keyed by Method, and then each calls the base
' version. InitCollections fills the source combo box, and the InputSource property converts
' between the selected combo item and the buffered index string.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Public Class pywiz_auxdpll_source_legacy
    Inherits base_pywiz
    Dim _index As UShort = 0
    Dim _sourceItems As ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(New ObservableCollection(Of PyWizComboBoxItem))
    Dim enableParam As pyWizBitfieldParam
    Dim sourceParam As pyWizBitfieldParam
    Dim numeratorParam As pyWizBitfieldParam
    Dim denominatorParam As pyWizBitfieldParam
    ''' <summary>
    ''' input_source and display_freq start as "Temp" placeholders and are replaced in
    ''' InitInputParams and InitDisplayParams.
    ''' </summary>
    Dim input_source As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_enable As New pyWizInputParam(wizObj, "Temp", "0")
    Dim display_freq As New pyWizInputParam(wizObj, "Temp", "0")

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Protected Overrides Sub InitOutputParams()
        ' The property name "InputSourceOutput" links this bitfield parameter to the read-only
        ' property below, which supplies the value to write.
        sourceParam = New pyWizBitfieldParam(Me, _apiRef.Dclk.Domain.Dpll.closed_src_path, Me.wizObj, "InputSourceOutput")
        Me._output_params.Add(sourceParam.Method, sourceParam)
        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        input_source = New pyWizInputParam(Me.wizObj, "InputSource", "0")
        _input_params.Add(input_source.Method, input_source)
        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()
        display_freq = New pyWizInputParam(Me.wizObj, "FreqDisplay", "0")
        _display_params.Add(display_freq.Method, display_freq)
        MyBase.InitDisplayParams()
    End Sub

    Protected Overrides Sub InitCollections()
        Dim item As PyWizComboBoxItem


        'Input Source selection dropdown contents
        Dim InputSourceCollection As ObservableCollection(Of PyWizComboBoxItem) = New ObservableCollection(Of PyWizComboBoxItem)
        Dim InputSourceEnum As DortaTor.Memory.BitFields.EnumUISettings = _apiRef.Dclk.Domain.Dpll.closed_src_path.BitField.UISettings
        InputSourceCollection = New ObservableCollection(Of PyWizComboBoxItem)
        'Fill source selection box with valid options
        For Each kvp As KeyValuePair(Of UInt16, String) In _chipManager.Channels(0).Dpll.Profiles(0)._sourceNameDict

            For Each i As DortaTor.Memory.BitFields.EnumUISettingsItem In InputSourceEnum.Items
                If kvp.Key = i.Value Then
                    item = New PyWizComboBoxItem
                    item.Name = "AuxDPLLsrc_" & kvp.Key.ToString
                    item.Content = kvp.Value
                    item.Index = kvp.Key
                    item.Style = DirectCast(Me.Resources("PyWizProfileComboBoxItem"), System.Windows.Style)
                    InputSourceCollection.Add(item)
                    Exit For
                End If
            Next
        Next
        ' The old view is replaced rather than changed, so InputSourcesList is raised to make
        ' bound combo boxes pick up the new list.
        _sourceItems = System.Windows.Data.CollectionViewSource.GetDefaultView(InputSourceCollection)
        MyBase.NotifyPropertyChanged("InputSourcesList")
        MyBase.InitCollections()
    End Sub

    'Used for combo box UI's, returns the selected item of the combo box
    Property InputSource() As PyWizComboBoxItem
        Get
            ' Convert.ToUInt16 throws if the buffered value is not a number from 0 to 65535. If no
            ' item has the index, a new empty item is returned instead of Nothing, and if several
            ' match, the last one wins.
            Dim srcIndex As UInt16 = Convert.ToUInt16(input_source.BufferedValue)
            Dim returnItem As New PyWizComboBoxItem
            For Each item As PyWizComboBoxItem In _sourceItems
                If item.Index = srcIndex Then
                    returnItem = item
                End If
            Next
            Return returnItem
        End Get
        Set(ByVal value As PyWizComboBoxItem)
            ' The index is stored as a string, and UpdateWizInputParam then passes the change on
            ' to the wizard.
            Me.input_source.Value = value.Index.ToString
            UpdateWizInputParam(Me.input_source)
        End Set
    End Property
    'Used to write to bitfields 
    ReadOnly Property InputSourceOutput() As String
        Get
            Return OutputReturn(sourceParam)
        End Get
    End Property
    'Used to display frequency changes on wizard
    ReadOnly Property FreqDisplay() As String
        Get
            ' BufferedValue is returned as is, with no formatting applied.
            Return Me.display_freq.BufferedValue
        End Get
    End Property
    'Used for populating combo box UI's
    ReadOnly Property InputSourcesList() As ICollectionView
        Get
            Return _sourceItems
        End Get
    End Property
End Class
