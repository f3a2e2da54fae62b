Imports System.ComponentModel

''' <summary>
''' By default no property reports an error. Derived classes override Item or Error to add
''' validation.
''' </summary>
Public Class ViewModelBase : Implements IDataErrorInfo, INotifyPropertyChanged

    ''' <summary>
    ''' Allows for error reporting in the base implementation in a derving
    ''' class can override the Item property and resturn global errors.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            Return Nothing
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public so that owners of an embedded view model can raise notifications on its behalf.
    ''' </summary>
    Public Sub onPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
