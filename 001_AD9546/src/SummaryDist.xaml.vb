' Lists one summary row per distribution output of a channel, plus a "No Enabled Outputs" label
' whose visibility is bound to AnyDistChannelEnabled through the DisableToCollapsedConverter.
' Setting Channel rebuilds the rows. SetManager then gives each row its DistChannels entry, so
' Channel must be set first or the rows get no manager.
Imports System.Windows
Imports System.Windows.Controls
Public Class SummaryDist
    Inherits SummaryBase
    Dim AllDisabled As New Label
    Dim _outputs As New List(Of SummaryOutput)
    Private Manager As ChannelManager
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        AllDisabled.Content = "No Enabled Outputs"
        AllDisabled.Visibility = Windows.Visibility.Collapsed
        AllDisabled.Style = DirectCast(Me.Resources("SummaryLabel"), Style)
    End Sub
    Public Sub SetManager(ByRef mgmt As ChannelManager)
        Manager = mgmt

        For i As Integer = 0 To _outputs.Count - 1
            ' Rows are matched to DistChannels by index, so DistChannels needs at least as many
            ' entries as there are rows.
            _outputs(i).SetManager(mgmt.DistChannels(i))
        Next

        Dim binding As System.Windows.Data.Binding = New System.Windows.Data.Binding("AnyDistChannelEnabled")
        binding.Source = Me.Manager
        binding.Converter = DirectCast(Me.Resources("DisableToCollapsedConverter"), Data.IValueConverter)
        Me.AllDisabled.SetBinding(Label.VisibilityProperty, binding)
    End Sub
    Private Sub InitializeOutputs()
        ' AllDisabled is put back first so it stays above the output rows.
        Me.Container.Children.Clear()
        _outputs.Clear()
        Me.Container.Children.Add(AllDisabled)
        Dim i As Integer = 0
        Dim CharList As New List(Of String)
        CharList.Add("A")
        CharList.Add("B")
        CharList.Add("C")

        ' The row count is 3 - Channel. Channel 0 gives Out0A:, Out0B: and Out0C:, and Channel 1
        ' gives Out1A: and Out1B:. Any Channel above 2 gives no rows.
        For i = 0 To 2 - Channel
            Dim outputRow As New SummaryOutput
            outputRow.SourceName = "Out" & Channel.ToString & CharList(i) & ":"
            _outputs.Add(outputRow)
            Me.Container.Children.Add(outputRow)
        Next
    End Sub
    Private _Channel As UInt16 = 0
    Public Property Channel() As UInt16
        Get
            Return _Channel
        End Get
        Set(ByVal value As UInt16)
            _Channel = value
            InitializeOutputs()
        End Set
    End Property

End Class
