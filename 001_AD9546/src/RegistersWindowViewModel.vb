' Exposes the memory map's full, updated and non-default register lists as WPF collection views
' and filters them by register address. The constructor takes the memory map view model, wraps
' each list in its default view, then calls RefreshViews to apply or remove filters. Changing
' areEngRegsVisible runs RefreshViews again.
Imports System.Windows.Data
Imports DORMELIA.Evaluation.Clock.ViewModels
Imports DortaTor.Common

''' <summary>
''' The ViewModel to the RegisterLayoutWindow.
''' </summary>
Public Class RegistersWindowViewModel : Inherits ViewModelBase
#Region "Constructor"
    Public Sub New()
        _mmvm = DevCommWrapper.MemoryMapViewModel

        ' GetDefaultView returns the default view kept for each source collection, so any filter
        ' set here also applies to other bindings that use that same default view.
        Registers = CollectionViewSource.GetDefaultView(_mmvm.Registers)
        UpdatedRegisters = CollectionViewSource.GetDefaultView(_mmvm.UpdatedRegisters)
        NonDefaultRegisters = CollectionViewSource.GetDefaultView(_mmvm.NonDefaultRegisters)

        ' The backing field already starts False, so this setter returns early and the explicit
        ' RefreshViews call below is what installs the filters.
        areEngRegsVisible = False
        RefreshViews()
    End Sub
#End Region ' constructor

#Region " Properties "
    Private WithEvents _mmvm As MemoryMapViewModel
    
    Private _Registers As System.ComponentModel.ICollectionView
    Public Property Registers As System.ComponentModel.ICollectionView
        Get
            Return _Registers
        End Get
        Private Set(value As System.ComponentModel.ICollectionView)
            ' Assigning the same view again raises no PropertyChanged.
            If Object.Equals(_Registers, value) Then Return
            _Registers = value
            onPropertyChanged("Registers")
        End Set
    End Property

    Private _UpdatedRegisters As System.ComponentModel.ICollectionView
    Public Property UpdatedRegisters As System.ComponentModel.ICollectionView
        Get
            Return _UpdatedRegisters
        End Get
        Private Set(value As System.ComponentModel.ICollectionView)
            If Object.Equals(_UpdatedRegisters, value) Then Return
            _UpdatedRegisters = value
            onPropertyChanged("UpdatedRegisters")
        End Set
    End Property

    Private _NonDefaultRegisters As System.ComponentModel.ICollectionView
    Public Property NonDefaultRegisters As System.ComponentModel.ICollectionView
        Get
            Return _NonDefaultRegisters
        End Get
        Private Set(value As System.ComponentModel.ICollectionView)
            If Object.Equals(_NonDefaultRegisters, value) Then Return
            _NonDefaultRegisters = value
            onPropertyChanged("NonDefaultRegisters")
        End Set
    End Property

    Private _areEngRegsVisible As Boolean
    Public Property areEngRegsVisible As Boolean
        Get
            Return _areEngRegsVisible
        End Get
        Set(ByVal value As Boolean)
            If _areEngRegsVisible = value Then Return
            _areEngRegsVisible = value
            ' The views are refiltered before the flag change is announced, so listeners see views
            ' that already match the new flag.
            RefreshViews()
            onPropertyChanged("areEngRegsVisible")
        End Set
    End Property
#End Region

#Region " Methods "

    ' Implement filter for registers according the current application mode
    Private Function CustomerRegisterFilter(ByVal Item As Object) As Boolean
        ' A register passes if its address is below the key register address or the application is
        ' in engineering mode. Example: a register one below the key address always passes, while
        ' one at the key address passes only in engineering mode.
        Dim reg As IRegister = TryCast(Item, IRegister)
        Return (reg.Address < DevCommWrapper.KeyRegisterAddress Or DevCommWrapper.ClockEval.isAppInEngMode)
    End Function

    Public Sub RefreshViews()
        If Not (IsNothing(Registers)) And Not (IsNothing(UpdatedRegisters)) And Not (IsNothing(NonDefaultRegisters)) Then
            If Not (_areEngRegsVisible) Then
                Registers.Filter = AddressOf CustomerRegisterFilter
                UpdatedRegisters.Filter = AddressOf CustomerRegisterFilter
                NonDefaultRegisters.Filter = AddressOf CustomerRegisterFilter
            Else
                Registers.Filter = Nothing
                UpdatedRegisters.Filter = Nothing
                NonDefaultRegisters.Filter = Nothing
            End If
        End If
        ' Refresh re-runs the current filter on every item, so an engineering-mode change is
        ' picked up even when the filter delegate stays the same.
        Registers.Refresh()
        UpdatedRegisters.Refresh()
        NonDefaultRegisters.Refresh()
    End Sub

#End Region  ' Methods

End Class
