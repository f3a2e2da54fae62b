' Shows an IUTS manager's frequency in freq_in and binds the Carrier grid's visibility to its
' Enabled flag through the EnableToCollapsedConverter. SourceName raises PropertyChanged so bound
' labels update.
Imports System.Windows
Imports System.Windows.Controls
Public Class SummaryIuts
    Inherits SummaryBase
    Private Manager As IutsManager

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The bindings exist only after this call, and they are tied to this manager object.
    ''' </summary>
    Public Sub SetManager(ByRef mgmt As IutsManager)
        Manager = mgmt

        Dim binding As System.Windows.Data.Binding = New System.Windows.Data.Binding("FrequencyDisplay")
        binding.Source = Me.Manager
        Me.freq_in.SetBinding(TextBlock.TextProperty, binding)

        binding = New System.Windows.Data.Binding("Enabled")
        binding.Source = Manager
        binding.Converter = DirectCast(Me.Resources("EnableToCollapsedConverter"), Data.IValueConverter)
        Me.Carrier.SetBinding(Grid.VisibilityProperty, binding)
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
