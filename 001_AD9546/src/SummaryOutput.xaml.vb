' Summarises one output channel. SetManager binds the output and modulator frequency text to a
' distribution channel manager, and uses the converter resource to show or hide the carrier grid
' and the modulator parts from the manager's enable flags. SourceName holds a label for the
' feeding source and raises change notification when it is set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Public Class SummaryOutput
    Inherits SummaryBase

    Private Manager As DistributionChannelManager

    Sub New()
        InitializeComponent()
    End Sub

    Sub SetManager(ByRef mgmt As DistributionChannelManager)
        Manager = mgmt

        Dim Bind As New Data.Binding("OutputFrequencyDisplay")
        Bind.Source = Manager
        freq_in.SetBinding(TextBlock.TextProperty, Bind)

        Bind = New Data.Binding("DriverEnable")
        Bind.Source = Manager
        Bind.Converter = Me.Resources("EnableToCollapsedConverter")
        Carrier.SetBinding(Grid.VisibilityProperty, Bind)

        Bind = New Data.Binding("ModulatorFrequencyDisplay")
        Bind.Source = Manager
        mod_freq_in.SetBinding(TextBlock.TextProperty, Bind)

        Bind = New Data.Binding("ModulatorEnableState")
        Bind.Source = Manager
        ' A single binding drives both the modulator frequency text and its label, so they appear
        ' and disappear together as ModulatorEnableState changes.
        Bind.Converter = Me.Resources("EnableToCollapsedConverter")
        mod_freq_in.SetBinding(TextBlock.VisibilityProperty, Bind)
        ModLabel.SetBinding(Grid.VisibilityProperty, Bind)

    End Sub

    Private _SourceName As String = "Unnamed Source"

    Public Property SourceName As String
        Get
            Return _SourceName
        End Get
        Set(value As String)
            _SourceName = value
            NotifyPropertyChanged("SourceName")
        End Set
    End Property

End Class
