Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows

Public Class block_ld
    Inherits baseLock

    Sub New()
        InitializeComponent()
        ' InitializeComponent must run first so MainCanvas exists.
        RenderView(MainCanvas)
    End Sub

    Private _titleLabel As New Label
    ''' <summary>
    ''' The caption shown to the right of the indicator, e.g. "CRC Fault".
    ''' </summary>
    Public Property _title As String
        Get
            Return CStr(_titleLabel.Content)
        End Get
        Set(value As String)
            _titleLabel.Content = value
            Canvas.SetLeft(_titleLabel, _ctrlw)
            If _titleLabel.Parent Is Nothing Then MainCanvas.Children.Add(_titleLabel)
        End Set
    End Property
End Class
