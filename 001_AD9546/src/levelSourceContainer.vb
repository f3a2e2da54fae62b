' A level that shows itself only while its Index equals SelectedIndex and Enable is true. The
' constructor binds its own Visibility to IsSelected, and every setter that feeds IsSelected
' raises a change for IsSelected rather than for its own name, so the visibility is re-evaluated
' whenever any input changes.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Controls

Public Class levelSourceContainer
    Inherits baseLevel


    Public Sub New()
        MyBase.New()
        ' Bindings inside this level without their own source, such as one on DisplayName, resolve
        ' against this object.
        Me.DataContext = Me
        'bind the visibility to a combination of selected index, index and enable
        Dim bind_visibility As New Binding("IsSelected")
        bind_visibility.Converter = New EnableToCollapsedVisibilityConverter
        bind_visibility.Source = Me
        Me.SetBinding(UIElement.VisibilityProperty, bind_visibility)
    End Sub

    Public Property Index() As UShort
        Set(ByVal value As UShort)
            _index = value
            NotifyPropertyChanged("IsSelected")
        End Set
        Get
            Return _index
        End Get
    End Property
    Public Property SelectedIndex() As UShort
        Set(ByVal value As UShort)
            _selected_index = value
            NotifyPropertyChanged("IsSelected")
        End Set
        Get
            Return _selected_index
        End Get
    End Property
    Public Property Enable() As Boolean
        Set(ByVal value As Boolean)
            _enabled = value
            NotifyPropertyChanged("IsSelected")
        End Set
        Get
            Return _enabled
        End Get
    End Property
    Public ReadOnly Property IsSelected() As Boolean
        Get
            ' The Boolean And evaluates both sides. For example, Index 2 and SelectedIndex 2 with
            ' Enable true give True, and clearing Enable gives False. The defaults 0, 0 and True
            ' make a new container start out visible.
            Return _index = _selected_index And Enable
        End Get
    End Property


    Public Property DisplayName() As String
        Set(ByVal value As String)
            _DisplayName = value
            NotifyPropertyChanged("DisplayName")
        End Set
        Get
            Return _DisplayName
        End Get
    End Property

    Private _enabled As Boolean = True
    Private _index As UShort = 0
    Private _selected_index As UShort = 0
    Private _DisplayName As String = " "

End Class
