' A summary control that shows an aux NCO manager's frequency and its tag frequency through
' bindings built in code. Visibility bindings use the EnableToCollapsedConverter resource on the
' Enabled flag. SourceName raises PropertyChanged from SummaryBase, so XAML bound to it updates.
Imports System.Windows
Imports System.Windows.Controls
Public Class SummaryAuxNco
    Inherits SummaryBase

    Private Manager As AuxNcoManager
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Call this after construction, because nothing is bound until it runs. Manager.Tag is read
    ''' once here, so a Tag object assigned later is not followed.
    ''' </summary>
    Public Sub SetManager(ByRef mgmt As AuxNcoManager)
        Manager = mgmt


        Dim binding As System.Windows.Data.Binding = New System.Windows.Data.Binding("FrequencyDisplay")
        binding.Source = Me.Manager
        Me.freq_in.SetBinding(TextBlock.TextProperty, binding)

        binding = New System.Windows.Data.Binding("Enabled")
        binding.Source = Manager
        binding.Converter = DirectCast(Me.Resources("EnableToCollapsedConverter"), Data.IValueConverter)
        Me.Carrier.SetBinding(Grid.VisibilityProperty, binding)

        'Tag
        binding = New System.Windows.Data.Binding("FrequencyDisplay")
        binding.Source = Me.Manager.Tag
        Me.tag_freq.SetBinding(TextBlock.TextProperty, binding)

        binding = New System.Windows.Data.Binding("Enabled")
        binding.Source = Manager.Tag
        binding.Converter = DirectCast(Me.Resources("EnableToCollapsedConverter"), Data.IValueConverter)
        ' The same binding object drives the visibility of both tag_freq and TagLabel.
        Me.tag_freq.SetBinding(TextBlock.VisibilityProperty, binding)
        Me.TagLabel.SetBinding(Grid.VisibilityProperty, binding)
    End Sub
    Private _SourceName As String = "Unnamed Source"
    Property SourceName() As String
        Get
            Return _SourceName
        End Get
        Set(ByVal value As String)
            _SourceName = value
            NotifyPropertyChanged("SourceName")
        End Set
    End Property
End Class
