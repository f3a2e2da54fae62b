' A WPF level for one auxiliary reference channel. The constructor links the receiver's nets and
' collects the connector nets of the child blocks and the channel divider. SetManager then
' attaches an AuxRefManager, which drives the pin selector, the enable state of each block and the
' divider. The selected index picks a pin label from a fixed table, refreshed on
' SelectedPinChanged and whenever AuxRefIndex is set.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

''' <summary>
''' Interaction logic for level_auxrefChannel.xaml
''' </summary>
Partial Public Class level_auxrefChannel
    Inherits baseLevel

    ''' <summary>
    ''' Maps selector index 0–6 to the pin label shown on the pin block; UpdatePinNumber uses Item,
    ''' so any other index throws KeyNotFoundException.
    ''' </summary>
    Private _pinNumbers As New Dictionary(Of UShort, String) From {{0, "32"},
                                                                  {1, "33"},
                                                                  {2, "35"},
                                                                  {3, "36"},
                                                                  {4, "37"},
                                                                  {5, "1"},
                                                                  {6, "5"}}

    ''' <summary>
    ''' Offset between AuxRefIndex and RefIndex: aux index 2 is reference index 6.
    ''' </summary>
    Private _numRefs As UShort = 4
    Private _auxrefIndex As UShort = 0

    Private _children As New List(Of baseBlock)

    Private Manager As AuxRefManager

    Public Sub New()
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView()

        'Nets
        receiver._linkedgnets = New List(Of net_generic) From {netp, net}
        receiver._linkedcnets = New List(Of net_connector) From {channel_divider.net_io(0), pin.net_io(0)}

        ' These are also the blocks that SetManager subscribes to EnableChanged.
        Me._childBlocks = New List(Of baseBlock) From {mpin, receiver, pin}
        Me._childLevels = New List(Of baseLevel)

        For Each b As baseBlock In _childBlocks
            Me._linkedcnets.Add(b.net_io(0))
        Next
        For Each l As baseLevel In _childLevels
            Me._linkedcnets.Add(l.net_io(0))
        Next
        ' channel_divider is not in _childBlocks, so it is added on its own; _childLevels is
        ' empty, so the loop above adds nothing.
        Me._linkedcnets.Add(channel_divider.net_io(0))


    End Sub

    ''' <summary>
    ''' handle manager specific setup here
    ''' </summary>
    ''' <param name="mgmt"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)

        ' Narrowing assignment: fails at run time if mgmt is not an AuxRefManager.
        Manager = mgmt

        Manager.AddDividerReference(channel_divider)

        Dim b As New Binding("SelectedPin") With {.Source = Manager}
        mpin.selector.SetBinding(Selector.SelectedIndexProperty, b)

        For Each block As baseBlock In Me._childBlocks
            AddHandler Manager.EnableChanged, AddressOf block.EnableChanged
        Next

        AddHandler Manager.EnableChanged, AddressOf channel_divider.EnableChanged

        AddHandler Manager.SelectedPinChanged, AddressOf UpdatePinNumber

        receiver.SetManager(Manager)

    End Sub

    Private Sub UpdatePinNumber(ByVal index As UShort)
        Me.pin._pinLabel = _pinNumbers.Item(index)
    End Sub

    ''' <summary>
    ''' The position of this channel within its source level, as the layout gives it.
    ''' </summary>
    Public Property ChannelIndex As UShort
    Public Property AuxRefIndex() As UShort
        Get
            Return Me._auxrefIndex
        End Get
        Set(ByVal value As UShort)
            Me._auxrefIndex = value
            mpin.selector.SelectedIndex = value
            ' Refreshes the label at once instead of waiting for the manager's event.
            UpdatePinNumber(value)
        End Set
    End Property

    Public Property RefIndex() As UShort
        Get
            Return _auxrefIndex + _numRefs
        End Get
        Set(ByVal value As UShort)
            ' Unlike AuxRefIndex, this only stores the index; selector and pin label are not
            ' refreshed, and a value below 4 overflows UShort.
            _auxrefIndex = value - _numRefs
        End Set
    End Property

End Class
