' Pairs a wizard page with a view model that turns one stored UInt16 index into three Visibility
' values. The control creates the view model and makes it its data context. Index 0, 1 or 2 makes
' the matching property Visible and the other two Collapsed, and any larger index collapses all
' three.
Imports System.ComponentModel

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
Public Class wizControlOutputFormat

    Inherits AD9546.baseWizControl

    Private _vm As wizOutputTermViewModel = New wizOutputTermViewModel
    Public Sub New()
        MyBase.New()
        ' Each control gets its own view model instance, set as DataContext so bindings on this
        ' control resolve against it.
        Me.DataContext = _vm
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
Public Class wizOutputTermViewModel
    Implements INotifyPropertyChanged

    Public Sub New()
        MyBase.New()
        ' Goes through the property setter, so the first option starts Visible and all change
        ' notifications are raised.
        SelectedIndex = 0
    End Sub
#Region "PropertyChanged Implementation"
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    Private _comboIndex As UInt16
    Public Property SelectedIndex As UInt16
        Get
            Return _comboIndex
        End Get
        Set(value As UInt16)
            _comboIndex = value
            ' All four names are raised because the three Visibility getters derive from
            ' _comboIndex, and they fire even when the value is unchanged.
            NotifyPropertyChanged("SelectedIndex")
            NotifyPropertyChanged("IsHcslSelected")
            NotifyPropertyChanged("IsLvdsSelected")
            NotifyPropertyChanged("IsLvpeclSelected")
        End Set
    End Property

    Public Property IsHcslSelected As System.Windows.Visibility

        Get
            If _comboIndex = 0 Then
                Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
        Set(ByVal value As System.Windows.Visibility)
            ' The written value is ignored: assigning any Visibility, even Collapsed, sets index
            ' 0, so with index 1 this makes IsLvdsSelected Collapsed and IsHcslSelected Visible.
            SelectedIndex = 0
        End Set
    End Property
    Public Property IsLvdsSelected As System.Windows.Visibility

        Get
            If _comboIndex = 1 Then
                Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
        Set(ByVal value As System.Windows.Visibility)
            ' As above, any write selects index 1, whatever Visibility is assigned.
            SelectedIndex = 1
        End Set
    End Property
    Public Property IsLvpeclSelected As System.Windows.Visibility
        Get
            If _comboIndex = 2 Then
                Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
        Set(ByVal value As System.Windows.Visibility)
            ' Any write selects index 2, making only IsLvpeclSelected Visible.
            SelectedIndex = 2
        End Set
    End Property
End Class
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
