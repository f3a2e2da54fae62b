Imports System.ComponentModel
''' <summary>
''' View Model for the serial communications.
''' </summary>
''' <remarks>The implementation for the command interface leveraged much from a published article.
''' The original application intended to use RelayCommen on the view model, however IDispose pattern being
''' implemented within RelayCommand piqued this named empty constructors and an issue with running the unit testing on WPFToolkit from SourceForce.net.  The discreptancy
''' between the AD9546 Clock.Evaluation.Unit.Tests and the WPFToolkit made it seem like the best implmentation would be to simply implement ICommand on this ViewModel.
''' </remarks>
Friend Class SerialCommViewModel : Implements INotifyPropertyChanged, IDataErrorInfo, System.Windows.Input.ICommand

    Private WithEvents _selectedRegister As Clock.Components.ViewModels.RegisterViewModel = Nothing
    Private WithEvents _regDataValidationViewModel As RegisterDataValidationViewModel = Nothing
    Private WithEvents _registers As ComponentModel.ICollectionView
    Private WithEvents _dataFormats As EnumItemsViewModel
    Private WithEvents _peripheralVM As Clock.Components.ViewModels.PeripheralManagerViewModel
    Private _dataFormat As RegisterDataValidationViewModel.RegisterDataTextFormat = RegisterDataValidationViewModel.RegisterDataTextFormat.Hex
    Private _controller As Clock.Components.IClockController
    Private _regs As New List(Of DortaTor.Common.IRegister)

#Region "Consructors"
    Public Sub New(componentManager As Clock.Components.ClockComponentManager)
        _controller = componentManager.ClockViewModel.Controller
        _peripheralVM = componentManager.PeripheralManagerViewModel
        For Each reg As Clock.Components.ViewModels.RegisterViewModel In componentManager.ClockViewModel.RegisterMap.AllRegisters
            ' Each register is wrapped around its underlying register. The RegisterMap's own view
            ' models are not reused.
            _regs.Add(New SerialCommRegisterViewModel(reg.WrappedRegister))
        Next
        ' WPF returns the same default view for the same source list, so any other binding to
        ' _regs shares this current item.
        _registers = System.Windows.Data.CollectionViewSource.GetDefaultView(_regs)
        _selectedRegister = CType(_registers.CurrentItem, Clock.Components.ViewModels.RegisterViewModel)
        ' Uses the field default of Hex, because the format list is built only after this line.
        _regDataValidationViewModel = New RegisterDataValidationViewModel(_selectedRegister, Me.DataFormat)
        _dataFormats = New EnumItemsViewModel(GetType(RegisterDataValidationViewModel.RegisterDataTextFormat))
    End Sub
#End Region

#Region "Properties"
    Public Property Registers As ComponentModel.ICollectionView
        Get
            Return _registers
        End Get
        Private Set(value As ComponentModel.ICollectionView)
            _registers = value
            onPropertyChanged("Registers")
        End Set
    End Property

    Public Property SelectedRegister As Clock.Components.ViewModels.RegisterViewModel
        Get
            Return _selectedRegister
        End Get
        Set(ByVal value As Clock.Components.ViewModels.RegisterViewModel)
            ' Nothing is ignored, so once a register is chosen the property never returns to
            ' Nothing through this setter.
            If Not IsNothing(value) Then
                If Not _selectedRegister Is Nothing And Not value Is Nothing Then
                    ' Equal registers raise nothing and keep the current validation view model.
                    If Not _selectedRegister.Equals(value) Then
                        _selectedRegister = value
                        Me.onPropertyChanged("SelectedRegister")
                        _updateRegisterValidationObject()
                    End If
                ElseIf _selectedRegister Is Nothing And Not value Is Nothing Then
                    _selectedRegister = value
                    Me.onPropertyChanged("SelectedRegister")
                    _updateRegisterValidationObject()
                End If
            End If
        End Set
    End Property
   
    Public Property SelectedData As String
        Get
            Return _regDataValidationViewModel.Data
        End Get
        Set(value As String)
            If _regDataValidationViewModel.Data <> value Then
                _regDataValidationViewModel.Data = value
                onPropertyChanged("SelectedData")
            End If
        End Set
    End Property

    Public ReadOnly Property IsDataValid As Boolean
        Get
            Return _regDataValidationViewModel.IsValid
        End Get
    End Property

    Public ReadOnly Property DataNeedsWrite As Boolean
        Get
            ' False when no register is selected.
            Return _selectedRegister IsNot Nothing AndAlso Not _selectedRegister.IsDataEqual
        End Get
    End Property

    Public ReadOnly Property DataFormats As ComponentModel.ICollectionView
        Get
            Return _dataFormats.Items
        End Get
    End Property

    Public Property DataFormat As RegisterDataValidationViewModel.RegisterDataTextFormat
        Get
            Return _dataFormat
        End Get
        Set(value As RegisterDataValidationViewModel.RegisterDataTextFormat)
            If _dataFormat <> value Then
                _dataFormat = value
                ' Pushes the new format into the validation view model, which owns how the text is
                ' parsed.
                _regDataValidationViewModel.DataFormat = value
                onPropertyChanged("DataFormat")
            End If
        End Set
    End Property

#End Region

#Region "Event Handlers"

    Private Sub _registers_CurrentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _registers.CurrentChanged
        Dim view As ComponentModel.ICollectionView = TryCast(sender, ComponentModel.ICollectionView)
        If view IsNot Nothing Then
            ' This path skips the SelectedRegister setter, so no SelectedRegister notification is
            ' raised. A non-register current item leaves the field Nothing, and the rebuild below
            ' is then skipped.
            _selectedRegister = TryCast(view.CurrentItem, Clock.Components.ViewModels.RegisterViewModel)
            _updateRegisterValidationObject()
        End If
    End Sub

    Private Sub _dataFormats_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _dataFormats.PropertyChanged
        If e.PropertyName = "SelectedValue" Then
            ' Only SelectedValue changes drive the format. The DataFormat setter ignores an
            ' unchanged value.
            Me.DataFormat = CType(_dataFormats.SelectedValue, RegisterDataValidationViewModel.RegisterDataTextFormat)
        End If
    End Sub

    Private Sub _regDataValidationViewModel_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _regDataValidationViewModel.PropertyChanged
        Select Case e.PropertyName
            Case "Data"
                onPropertyChanged("SelectedData")
            Case "IsValid"
                onPropertyChanged("IsDataValid")
                ' Only an IsValid change re-queries commands. Data changes alone do not.
                Me.onCanExecuteChanged()
        End Select
    End Sub

    Private Sub _peripheralVM_IsSelectedHardwareConnectedChanged(sender As Object, e As System.EventArgs) Handles _peripheralVM.IsSelectedHardwareConnectedChanged

        ' Connection changes re-query CanExecute for both commands.
        Me.onCanExecuteChanged()

    End Sub

#End Region

    ''' <summary>
    ''' Create a new view model when the registre changes.
    ''' </summary>
    ''' <remarks>The re initilizaiotn of the VM is required to support validation notifications from the INotifiyDataErrorInfo interface.</remarks>
    Private Sub _updateRegisterValidationObject()
        If Not _selectedRegister Is Nothing Then
            ' Assigning the WithEvents field detaches the handler from the old validation view
            ' model and attaches it to the new one. This keeps Data and IsValid notifications tied
            ' to the current register.
            _regDataValidationViewModel = New RegisterDataValidationViewModel(Me.SelectedRegister, DataFormat)
            ' The setter sees an unchanged value and raises nothing, so SelectedData is raised
            ' explicitly on the next line.
            SelectedData = _regDataValidationViewModel.Data
            onPropertyChanged("SelectedData")
        End If
        onPropertyChanged("DataNeedsWrite")
        ' A new validation view model or no register at all can change what the commands allow,
        ' so they must re-query CanExecute.
        Me.onCanExecuteChanged()
    End Sub

#Region "Interfaces Implementation"

    Protected Sub onPropertyChanged(ByVal PropertyName As String)

        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))

    End Sub

    ''' <summary>
    ''' Property changed event handler to provide binding notifications.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Global error.  Not used.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Indexed property to pass validation reporting to the bound view.
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <value></value>
    ''' <remarks>This ViewModel demonstrates the various patterns to deal with data error reporting in WPF.  The pattern demonstrate by this
    ''' VM demonstrates how to safely embed several viewmodels with validations.</remarks>
    Public ReadOnly Property Item(ByVal propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            If propertyName = "SelectedData" Then
                ' Only SelectedData reports errors, using the validation view model's message for
                ' its Data property. Every other property reports none.
                Return _regDataValidationViewModel.Item("Data")
            Else
                Return Nothing
            End If
        End Get
    End Property
    Protected Overridable Function VaidateSelectedRegister(ByVal register As Clock.Components.ViewModels.RegisterViewModel) As String
        Return ""
    End Function

    ''' <summary>
    ''' ICommand interface implementation.  Determines the btn/control enabled state to the view based on data validation and communication state.
    ''' </summary>
    ''' <param name="parameter">Control command parameter associated with the IComand interface.</param>
    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Dim cmd As String = TryCast(parameter, String)
        Dim result As Boolean = False
        ' Without a validation view model every command is disabled. This also keeps WriteRegister
        ' from reading IsValid on Nothing.
        If _regDataValidationViewModel Is Nothing Then cmd = String.Empty
        Select Case cmd
            Case "WriteRegister"
                ' Write is gated on a selected register and valid text, read on a selected register
                ' and the controller.
                result = _selectedRegister IsNot Nothing AndAlso _regDataValidationViewModel.IsValid
            Case "ReadRegister"
                result = _selectedRegister IsNot Nothing AndAlso _controller.IsReadEnabled
            Case Else
                result = False
        End Select
        Return result
    End Function

    ''' <summary>
    ''' ICommand interface implementation supporting the IsEnabled control state based on the DataValidations rules.
    ''' </summary>
    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    ''' <summary>
    ''' ICommand interface implementation to support Control binding.
    ''' </summary>
    ''' <param name="parameter">Control parameter  paramterized as a string.  Driven from the control's CommandParameter value.</param>
    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim cmd As String = TryCast(parameter, String)
        Select Case cmd
            Case "WriteRegister"
                ' Execute does not re-check CanExecute. A non-string or unknown parameter does
                ' nothing.
                _controller.WriteRegister(_selectedRegister)
            Case "ReadRegister"
                _controller.ReadRegister(_selectedRegister)
                ' Runs after the read, so the validation view model picks up the value just read
                ' from the hardware.
                _regDataValidationViewModel.RefreshData()
            Case Else
        End Select


    End Sub

    Protected Overridable Sub onCanExecuteChanged()

        RaiseEvent CanExecuteChanged(Me, New EventArgs())

    End Sub


#End Region

    Private Sub _selectedRegister_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _selectedRegister.PropertyChanged
        ' Either change can flip IsDataEqual, and DataNeedsWrite is its negation.
        If e.PropertyName = "IsDataEqual" Or e.PropertyName = "Data" Then
            onPropertyChanged("DataNeedsWrite")
        End If
    End Sub
End Class
