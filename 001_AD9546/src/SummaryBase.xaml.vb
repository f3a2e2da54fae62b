Imports System.ComponentModel
Imports System.Windows.Controls
Public Class SummaryBase
    Inherits UserControl
    Implements INotifyPropertyChanged
    'DataContext for the Inherit User Control
    Public Sub New()
        ' Self DataContext lets derived XAML bind to properties like SourceName. Bindings with an
        ' explicit Source are unaffected.
        Me.DataContext = Me
    End Sub

    Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    'Event Handler used to mark this control dirty so we can bind on it.
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        ' Callers must pass the exact property name, or bound targets will not refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
