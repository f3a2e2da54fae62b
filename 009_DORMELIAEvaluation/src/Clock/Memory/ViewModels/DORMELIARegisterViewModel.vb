' Wraps a register to track whether its current data matches the default data captured at
' construction. Both constructors subscribe to the register's DataChanged event, and each event
' recomputes the flag through _EvaluateIsDataDefault. Reset writes the cached default back into
' both HardwareData and Data.
Imports DortaTor.Memory
Imports DortaTor.Memory.Wpf
Imports DortaTor.Common
Imports DortaTor.Hardware

Imports Microsoft.Practices.Prism.Events

Imports Clock.Components.ViewModels

Imports DORMELIA.Evaluation.Common

Namespace Clock.Memory.ViewModels
Public Class DORMELIARegisterViewModel
    Inherits RegisterViewModel

    Dim _isDataDefault As Boolean
    Dim _defaultData As BitVector

    Public Sub New(ByVal register As Register)
        MyBase.New(register)
        AddHandler register.DataChanged, AddressOf _WrappedRegister_DataChanged
        ' Store the initial data as default data
        _defaultData = WrappedRegister.GetDefaultData
        ' Starts from a comparison of the current data with the default; later comparisons happen
        ' on each DataChanged.
        _isDataDefault = Data.Equals(_defaultData)
    End Sub

    ''' <summary>
    ''' Performs the same subscription and default capture as the other constructor, with an event
    ''' aggregator also passed to the base.
    ''' </summary>
    Public Sub New(ByVal register As Register, ByVal eventAggregator As IEventAggregator)
        MyBase.New(register, eventAggregator)
        AddHandler register.DataChanged, AddressOf _WrappedRegister_DataChanged
        _defaultData = register.GetDefaultData
        _isDataDefault = Data.Equals(_defaultData)
    End Sub

    Public ReadOnly Property DefaultData As BitVector
        Get
            Return _defaultData
        End Get
    End Property

    Public Property IsDataDefault
        Get
            Return _isDataDefault
        End Get
        Private Set(ByVal value)
            ' Notifies only when the flag actually flips, so repeated data changes that keep the
            ' same result raise no IsDataDefault notification.
            If value <> _isDataDefault Then
                _isDataDefault = value
                NotifyPropertyChanged("IsDataDefault")
            End If
        End Set
    End Property

    Public Overloads Sub Reset()
        HardwareData = DefaultData
        Data = DefaultData
    End Sub

    ''' <summary>
    ''' Routes the comparison through the property setter so bindings get notified, then returns the
    ''' stored flag.
    ''' </summary>
    Private Function _EvaluateIsDataDefault() As Boolean
        ' Test to see if the current data is the default value
        IsDataDefault = Data.Equals(DefaultData)
        Return _isDataDefault
    End Function
    
    Private Sub _WrappedRegister_DataChanged(ByVal sender As Object, ByVal e As EventArgs)
        _EvaluateIsDataDefault()
    End Sub
End Class
End Namespace
