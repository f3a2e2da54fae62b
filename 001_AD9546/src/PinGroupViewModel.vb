Imports DortaTor.Common
Imports DortaTor.Common.BitFields
Imports DortaTor.Common.DataFields
Imports DortaTor.Hardware.Ports

''' <summary>
''' Wraps a PinGroup for binding. Events from the wrapped group are raised again with this view
''' model as sender.
''' </summary>
Public Class PinGroupViewModel : Inherits ViewModelBase : Implements IPinField

    Public Property WrappedPinGroup As PinGroup
        Get
            Return _wrappedPinGroup
        End Get
        Private Set(value As PinGroup)
            ' Null and the same instance are ignored.
            If value Is Nothing Then Return
            If value.Equals(_wrappedPinGroup) Then Return
            _wrappedPinGroup = value
        End Set
    End Property

    Private WithEvents _wrappedPinGroup As PinGroup

#Region " Properties "
    Public ReadOnly Property DirectionText As String
        Get
            ' The text names the opposite direction: In gives "Out", and any other direction gives
            ' "In".
            If (WrappedPinGroup.Direction = PinDirection.In) Then
                Return PinDirection.Out.ToString
            Else
                Return PinDirection.In.ToString
            End If
        End Get
    End Property


    ''' <summary>
    ''' Lists the PinDirection values. A change of SelectedValue is written to Direction by
    ''' _directions_PropertyChanged.
    ''' </summary>
    Private WithEvents _directions As EnumItemsViewModel
    Public ReadOnly Property Directions As System.ComponentModel.ICollectionView
        Get
            Return _directions.Items
        End Get
    End Property

    '- NOTE: The purpose of these view model classes is to facilitate binding of UI to properties of wrapped objects.
    '- Pass-through property with a public setter facilitates binding and triggers required under-the-hood functionality
    Public Property Direction As PinDirection
        Get
            Return _wrappedPinGroup.Direction
        End Get
        Set(value As PinDirection)
            ' Every value is passed through without an equality check. The group's
            ' DirectionChanged then refreshes Direction and DirectionText.
            _wrappedPinGroup.Direction = value
        End Set
    End Property
#End Region


    Public Sub New(ByVal PinGroupObject As PinGroup)
        ' The group must be set before the direction list is created and selected, because the
        ' selection handler writes Direction to the group.
        _wrappedPinGroup = PinGroupObject
        _directions = New EnumItemsViewModel(GetType(PinDirection))
        Me._SelectDirection(_wrappedPinGroup.Direction)
    End Sub

#Region " Methods "
    Private Sub _SelectDirection(ByVal direction As PinDirection)
        _directions.SelectItem(direction)
    End Sub

#Region " CompositeDataField interface "
    ''' <summary>Occurs when the <see cref="IPinField.Direction"/> property value of the the object is changed. </summary>
    Public Event DirectionChanged As EventHandler Implements IPinField.DirectionChanged

    ''' <summary>Occurs when the <see cref="CompositeDataField.Data">value</see> of the object is changed intentionally or by a propagation event.</summary>
    ''' <remarks>The <see cref="CompositeDataField.DataChanged"/> event does not occurs if the <see cref="CompositeDataField1.Data">field value</see> is unchanged.</remarks>
    Public Event DataChanged As EventHandler Implements IPinField.DataChanged

    ''' <summary>Occurs when the value is set despite the value being the same.</summary>
    Public Event DataAsserted As EventHandler Implements IPinField.DataAsserted

    ''' <summary>Gets the <see cref="Length">length</see> of the data field in <see cref="Bit">bits</see>.</summary>
    ''' <value>An <see cref="Integer"/> value.</value>
    ''' <returns>The <see cref="IDataField.Length"/> of the data field.</returns>
    Public ReadOnly Property Length As Integer Implements IPinField.Length
        Get
            ' These casts throw InvalidCastException if the wrapped PinGroup is not a
            ' CompositeBitField or CompositeDataField(Of BitVector).
            Return CType(WrappedPinGroup, CompositeBitField).Length
        End Get
    End Property

    ''' <summary>Asserts that the <see cref="CompositeDataField(Of T).Data">data</see> is set. Raises the <see cref="CompositeDataField(Of T).DataAsserted"/> event.</summary>
    ''' <remarks>Data must be set to its current value to propagate associated changes.</remarks>
    Public Sub Assert() Implements IPinField.Assert
        CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Assert()
    End Sub

    ''' <summary>Gets or sets the value of the <see cref="CompositeDataField(Of T)">CompositeDataField(Of T)</see>.</summary>
    ''' <value>The <see cref="BitVector">data</see> to set.</value>
    ''' <returns>The current <see cref="CompositeDataField.Data">data</see>.</returns>
    ''' <remarks>Setting the <see cref="CompositeDataField.Data">data</see> implicitly issues a call to the <see cref="CompositeDataField.Assert">Assert</see> method.</remarks>
    Public Property Data As BitVector Implements IPinField.Data
        Get
            Return CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Data
        End Get
        Set(value As BitVector)
            ' A value equal to the current data is dropped here, so no DataAsserted follows. Call
            ' Assert to re-propagate an unchanged value.
            If value <> CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Data Then
                CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Data = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the default value of the <see cref="CompositeDataField(Of T)">composite data field</see>.
    ''' </summary>
    ''' <value>The default <see cref="CompositeDataField.Data">field data</see>.</value>
    ''' <returns>Default <see cref="CompositeDataField.Data">data</see>.</returns>
    Public ReadOnly Property DefaultData As BitVector Implements IPinField.DefaultData
        Get
            Return CType(WrappedPinGroup, CompositeDataField(Of BitVector)).DefaultData
        End Get
    End Property

    ''' <summary>
    ''' Resets the <see cref="CompositeDataField.Data">field data</see> to its <see cref="CompositeDataField.DefaultData">default data</see>.
    ''' </summary>
    Public Sub Reset() Implements IPinField.Reset
        CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Reset()
    End Sub

    ''' <summary>
    ''' Gets the name of the <see cref="CompositeDataField">data field</see>.
    ''' </summary>
    ''' <value>The data field name.</value>
    ''' <returns>A <see cref="String">string</see>.</returns>
    Public ReadOnly Property Name As String Implements IPinField.Name
        Get
            Return CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Name
        End Get
    End Property

    ''' <summary>
    ''' Gets a short description of the <see cref="CompositeDataField">data field</see>.
    ''' </summary>
    ''' <value>A short description of the data field</value>
    ''' <returns>A <see cref="String">string</see>.</returns>
    Public ReadOnly Property Description As String Implements IPinField.Description
        Get
            Return CType(WrappedPinGroup, CompositeDataField(Of BitVector)).Description
        End Get
    End Property

    ''' <summary>Gets or sets the <see cref="BitVector">Pin direction</see> value.</summary>
    ''' <value>A <see cref="BitVector">vector</see> specifying the pin direction value.</value>
    ''' <returns>A <see cref="BitVector">data value</see> for the bit(s) comprising the pin.</returns>
    ''' <remarks>The number of bits set in the value vector must equal the <see cref="BitField.Length">length</see> of the bit field.</remarks>
    Private Property IPinField_Direction As BitVector Implements IPinField.Direction
        Get
            ' This BitVector direction is separate from the PinDirection-typed Direction property
            ' above.
            Return CType(WrappedPinGroup, IPinField).Direction
        End Get
        Set(ByVal value As BitVector)
            Dim wrapped As IPinField = WrappedPinGroup
            ' The group is written only when the vector differs, compared with Equals.
            If Not (value.Equals(wrapped.Direction)) Then
                wrapped.Direction = value
            End If
        End Set
    End Property

    '- add bubbling event
    Protected Overridable Sub onDataAsserted(ByVal e As EventArgs)
        RaiseEvent DataAsserted(Me, e)
    End Sub

    '- add bubbling event
    Protected Overridable Sub onDataChanged(ByVal e As EventArgs)
        RaiseEvent DataChanged(Me, e)   ' this event has already been handled, bubble it
    End Sub

    '- simply bubbles this event
    Protected Overridable Sub onDirectionChanged(ByVal e As EventArgs)
        RaiseEvent DirectionChanged(Me, e)
    End Sub

#End Region ' CompositeDataField interface


#End Region  ' Methods

#Region " Event Handlers "

        '- no handling necessary, routed up
    Private Sub _wrappedPinGroup_DataAsserted(ByVal sender As Object, ByVal e As EventArgs) Handles _wrappedPinGroup.DataAsserted
        onDataAsserted(e)
    End Sub

    Private Sub _wrappedPinGroup_DataChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _wrappedPinGroup.DataChanged
        ' The event is raised again first, then the binding is told that Data changed.
        onDataChanged(e)        ' raises already handled event
        onPropertyChanged("Data")
    End Sub

    Private Sub _wrappedPinGroup_DirectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _wrappedPinGroup.DirectionChanged
        onDirectionChanged(e)
        onPropertyChanged("Direction")
        ' DirectionText is derived from Direction, so both are announced.
        onPropertyChanged("DirectionText")
    End Sub

    '- link MVVM property to handled property
    Private Sub _directions_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _directions.PropertyChanged
        ' Only SelectedValue changes are written back; other property changes of the list are
        ' ignored.
        If (e.PropertyName = "SelectedValue") Then Direction = CType(_directions.SelectedValue, PinDirection)
    End Sub
#End Region


End Class
