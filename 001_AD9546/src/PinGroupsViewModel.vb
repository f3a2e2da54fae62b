Imports System.Windows.Data
Imports Clock.Components
Imports Clock.Components.ViewModels

Imports DortaTor.Hardware.Ports

Public Class PinGroupsViewModel : Inherits ViewModelBase : Implements DortaTor.Common.IDisplayInfo
#Region " Properties "
    Private _pinGroups As System.ComponentModel.ICollectionView = Nothing

    ''' <summary>Gets the pin groups exposed to the GUI.</summary>
    Public ReadOnly Property PinGroups As System.ComponentModel.ICollectionView
        Get
            Return _pinGroups
        End Get
    End Property
#End Region  '- Properties


#Region " Fields "

    Private _name As String
    Private _description As String
    Private WithEvents _cvm As ClockViewModel = Nothing
    Private WithEvents _pmvm As PeripheralManagerViewModel = Nothing
#End Region  '- Fields

#Region " Constructor "
    Public Sub New(ByVal clockComponentManager As ClockComponentManager)
        ' Defaults to the name "Pin Groups" with an empty description.
        Me.New(clockComponentManager, "Pin Groups", "")
    End Sub
    Public Sub New(ByVal clockComponentManager As ClockComponentManager, ByVal name As String, ByVal description As String)
        _name = name
        _description = description

        ' Both fields must be set before _UpdatePinGroups, which reads them. Assigning the
        ' WithEvents fields also hooks the hardware events.
        _pmvm = clockComponentManager.PeripheralManagerViewModel
        _cvm = clockComponentManager.ClockViewModel
        _UpdatePinGroups()
    End Sub
#End Region  '- Constructor


#Region " Method "
    ''' <summary>
    ''' Refreshes the pin groups when the selected hardware changes.
    ''' </summary>
    Private Sub _pmvm_SelectedHardwareChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pmvm.SelectedHardwareChanged
        ' Both hardware events rebuild the whole list from scratch.
        _UpdatePinGroups()
    End Sub

    Private Sub _pmvm_IsSelectedHardwareConnectedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pmvm.IsSelectedHardwareConnectedChanged
        _UpdatePinGroups()
    End Sub
#End Region  '- Methods
#Region " Helpers "
    ''' <summary>
    ''' Populates the gui-exposed <see cref="PinGroups"/>
    ''' for the current hardware configuration
    ''' </summary>
    ''' <remarks>If no hardware is connected, all known pin groups are exposed;
    ''' otherwise only the mapped groups are exposed. This runs on every hardware change</remarks>
    Protected Sub _UpdatePinGroups()
        Dim groupViewModels As New List(Of PinGroupViewModel)

        '- we are not connected, so get all known groups
        If Not (_pmvm.IsSelectedHardwareConnected) Then
            ' When disconnected, every known group is exposed; when connected, only the mapped
            ' groups are.
            For Each _Group In _cvm.GpioProtocol.PinGroups
                Dim vm As New PinGroupViewModel(_Group)
                groupViewModels.Add(vm)
            Next
        Else
            '- find exposed pingroups
            For Each _mappedgroup In _cvm.GpioProtocol.MappedGroups
                Dim vm As New PinGroupViewModel(_mappedgroup)
                groupViewModels.Add(vm)
            Next
        End If

        '- set exposed property
        Me._pinGroups = CollectionViewSource.GetDefaultView(groupViewModels)
        ' Each rebuild produces a new list and a new default view, so any selection or sorting on
        ' the old view is lost. The notification makes bindings pick up the new view.
        onPropertyChanged("PinGroups")
    End Sub
#End Region  '- Helpers

#Region " IDisplayInfo Implementation "
    ''' <summary>Gets the short name of the component.</summary>
    ''' <value>A <see cref="String">string</see> value.</value>
    ''' <returns>The name of the component.</returns>
    Public ReadOnly Property Name As String Implements DortaTor.Common.IDisplayInfo.Name
        Get
            Return Me._name
        End Get
    End Property

    ''' <summary>Gets the component description.</summary>
    ''' <value>A <see cref="String">string</see> value.</value>
    ''' <returns>The description of the component.</returns>
    Public ReadOnly Property Description As String Implements DortaTor.Common.IDisplayInfo.Description
        Get
            Return Me._description
        End Get
    End Property
#End Region  ' IDisplayInfo Implementation

End Class
