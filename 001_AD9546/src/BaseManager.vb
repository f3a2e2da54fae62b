' Keeps the frequency and enabled state of one clock block, ties bit-field containers in the chip
' model to handlers, and passes sync, enable and disable calls down a tree of child managers.
' InitializeEvents turns each entry of EventConnections, which inheriting classes fill, into an
' event object that watches the registers under that field. SyncValues raises those register
' events with ForceUpdate set, then clears it and announces Enabled and Freq to listeners, then
' does the same for each child. Frequency input runs from UserFreq through the overridable
' UpdateFreq into Freq, which refreshes the display strings and raises FreqChanged.
Imports DortaTor.Memory
Imports System.ComponentModel
Public Class BaseManager
    Implements INotifyPropertyChanged
    Protected chipRef As Container
    Dim defaultNumDec As UInt16 = 4

#Region "Child Route"
    Protected Children As New List(Of BaseManager)
#Region "Events"
    ''' <summary>
    ''' Keyed by the container's UniqueName; Dictionary.Add throws on a repeated key, so
    ''' InitializeEvents must run once and no two containers may share a UniqueName.
    ''' </summary>
    Dim EventObjs As New Dictionary(Of String, ViewModelEvent)
    Protected EventConnections As New Dictionary(Of BitFieldContainer, ViewModelEvent.Register_UpdatedEventHandler)
    Protected Overridable Sub ConfigureEventDictionary()
        ' Overridden by inheriting objects
    End Sub
    ''' <summary>
    ''' Must run after EventConnections is filled; entries added later get no event object and no
    ''' handler.
    ''' </summary>
    Protected Sub InitializeEvents()
        For Each kvp In EventConnections
            Dim evt = CreateEventObject(kvp.Key)
            EventObjs.Add(kvp.Key.UniqueName, evt)
            AddHandler evt.Register_Updated, kvp.Value
        Next
    End Sub
    ''' <summary>
    ''' Only register-updated events are switched back on, and only after regs is set. One register
    ''' is listed per slice, in slice order.
    ''' </summary>
    Function CreateEventObject(ByRef obj As BitFieldContainer) As ViewModelEvent
        Dim evt = New ViewModelEvent(obj.ClockViewModel) ' Create new event builder
        Dim reg_lst As New Generic.List(Of Register)
        Dim slice_lst As Generic.List(Of BitSlice) = obj.BitField.Slices

        evt.BitFieldEventsEnabled = False
        evt.RegisterEventsEnabled = False
        evt.RegisterIOEventsEnabled = False
        evt.RegisterUpdatedEventsEnabled = False

        For Each slice In slice_lst
            ' CType throws InvalidCastException if a slice's target aggregate is not a Register.
            reg_lst.Add(CType(slice.TargetBinding.Aggregate, Register))
        Next

        evt.regs = reg_lst.ToArray()
        evt.RegisterUpdatedEventsEnabled = True

        Return evt
    End Function
    ''' <summary>
    ''' Recurses through Children, so the child tree must not contain a cycle; EnableEvents below
    ''' mirrors this.
    ''' </summary>
    Sub DisableEvents()
        For Each evt In EventObjs.Values
            evt.RegisterUpdatedEventsAllowed = False
        Next
        For Each child In Children
            child.DisableEvents()
        Next
    End Sub
    Sub EnableEvents()
        For Each evt In EventObjs.Values
            evt.RegisterUpdatedEventsAllowed = True
        Next
        For Each child In Children
            child.EnableEvents()
        Next
    End Sub
    Sub SyncValues()
        ' ForceUpdate is True only while the incoming events run, so handlers can tell a full sync
        ' from an ordinary register update.
        _forceUpdate = True
        TriggerIncomingEvents()
        _forceUpdate = False
        ' Raises EnableChanged and FreqChanged even when nothing changed, so listeners pick up the
        ' current state after a sync.
        TriggerOutgoingEvents()
        For Each child In Children
            child.SyncValues()
        Next
    End Sub
    Protected Sub TriggerIncomingEvents()
        For Each evt In EventObjs.Values
            evt.RaiseRegisterUpdated()
        Next
    End Sub
    Protected Overridable Sub TriggerOutgoingEvents()
        RaiseEvent EnableChanged(Enabled)
        RaiseEvent FreqChanged(Freq)

    End Sub
#End Region
#Region "JSON"
    Overridable Sub JsonSave(ByRef writer As Newtonsoft.Json.JsonWriter)
        writer.WriteStartObject()

        writer.WritePropertyName("Freq")
        writer.WriteValue(FreqStr)

        writer.WriteEndObject()
    End Sub
    Overridable Sub JsonLoad(ByVal json As Newtonsoft.Json.Linq.JObject)
        For Each kvp As KeyValuePair(Of String, Newtonsoft.Json.Linq.JToken) In json
            If kvp.Key = "Freq" Then
                UserFreq = Convert.ToDouble(kvp.Value)
            End If
        Next
    End Sub
#End Region
#End Region

#Region "Main"
#Region "Name"
    Property Name As String = "Unnamed"
#End Region

#Region "user device behavioural variables"
    Protected ReadOnly Property ForceUpdate As Boolean
        Get
            Return _forceUpdate
        End Get
    End Property
    Dim _forceUpdate As Boolean = False
#End Region

#Region "Behaviour Related Variables"
#Region "Enable"
    Dim _enabled As Boolean = True
    Event EnableChanged(state As Boolean)
    ''' <summary>
    ''' The getter returns False while ForceDisable is set, but the setter compares against
    ''' _enabled, so a change made while forced off is stored and raises EnableChanged(False).
    ''' </summary>
    Property Enabled As Boolean
        Get
            Return (Not ForceDisable And _enabled)
        End Get
        Set(ByVal value As Boolean)
            If Not value = _enabled Then
                _enabled = value
                NotifyPropertyChanged("Enabled")
                RaiseEvent EnableChanged(Enabled)
            End If
        End Set
    End Property
    Dim _ForceDisable As Boolean = False
    Property ForceDisable As Boolean
        Get
            Return _ForceDisable
        End Get
        Set(value As Boolean)
            ' The EnableUpdated hook runs before Enabled is announced, so overrides see the new
            ' ForceDisable value first.
            If Not value = ForceDisable Then
                _ForceDisable = value
                EnableUpdated()
                NotifyPropertyChanged("Enabled")
                RaiseEvent EnableChanged(Enabled)
            End If
        End Set
    End Property
    Protected Overridable Sub EnableUpdated()

    End Sub
#End Region
#End Region
#End Region
#Region "Properties"
#Region "Freq"
    Dim _freq As Double = 0
    Event FreqChanged(Freq As Double)
    Property Freq As Double
        Get
            Return _freq
        End Get
        Set(ByVal value As Double)
            ' Because _freq is assigned first, the UserFreq assignment below sees value = Freq and
            ' leaves _userFreq as it was. Example: setting UserFreq to 10e6 while Freq is 0 stores
            ' 10e6, then UpdateFreq sets Freq to 10e6, FreqStr becomes "10000000" and
            ' FreqChanged(10e6) is raised.
            If Not value = _freq Or Not value = UserFreq Then
                _freq = value
                UserFreq = value
                FreqStr = value.ToString
                FrequencyDisplay = FormatFrequencyString(value)
                NotifyPropertyChanged("FreqStr")
                NotifyPropertyChanged("FrequencyDisplay")
                RaiseEvent FreqChanged(value)
            End If
        End Set
    End Property
#Region "General"
    ''' <summary>
    ''' Field initializers run in declaration order, so _freq is already 0 here.
    ''' </summary>
    Property FrequencyDisplay As String = FormatFrequencyString(_freq)
    Property FreqStr As String = "0"
#End Region
    Dim _userFreq As Double = 0
    Property UserFreq As Double
        Set(value As Double)
            ' A value equal to the current Freq is ignored, so entering the present frequency
            ' again triggers no update.
            If Not value = Freq Then
                _userFreq = value
                UserInputFrequencyUpdated()
            End If
        End Set
        Get
            Return _userFreq
        End Get
    End Property
    Property InputToolTip As String = ""
    Dim _fMax As Double = 0
    ''' <summary>
    ''' FreqMax and FreqMin are only stored; neither Freq nor UserFreq is checked against them here.
    ''' </summary>
    Property FreqMax As Double
        Get
            Return _fMax
        End Get
        Set(value As Double)
            _fMax = value
        End Set
    End Property
    Dim _fMin As Double = 0
    Property FreqMin As Double
        Get
            Return _fMin
        End Get
        Set(value As Double)
            _fMin = value
        End Set
    End Property

#Region "Methods"
#Region "Matlab Updates"
    ''' <summary>
    ''' Overrides can derive Freq from UserFreq in some other way; the default copies it unchanged.
    ''' </summary>
    Protected Overridable Sub UpdateFreq()
        Freq = UserFreq
    End Sub
    Protected Overridable Sub UserInputFrequencyUpdated()
        UpdateFreq()
    End Sub
#End Region
#End Region
#End Region
#End Region
#Region "display functions"
    Function FormatDivideDisplay(value As Double) As String
        Return FormatDivideDisplay("/", value, defaultNumDec)
    End Function
    Function FormatDivideDisplay(symbol As String, value As Double) As String
        Return FormatDivideDisplay(symbol, value, defaultNumDec)
    End Function
    Function FormatDivideDisplay(symbol As String, value As Double, numDec As UInt16) As String
        ' Trailing zeros are trimmed only when numDec > 0. For example, 2.5 with 4 decimals gives
        ' "2.5000", then "2.5", then "/2.5"; 3 gives "3.0000", then "3.", and the check below cuts
        ' it to "/3".
        Dim result As String = If(numDec > 0, FormatNumber(value, numDec).TrimEnd("0"c), FormatNumber(value, numDec))
        If Right(result, 1) = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator Then
            result = Left(result, result.Length - 1)
        End If

        Return symbol & result
    End Function
    Function FormatEmbeddedDivide(value As Double) As String
        Return FormatDivideDisplay("", value, defaultNumDec)
    End Function
    Protected Function FormatFrequencyString(f As Double) As String
        Return displaystringunits(f, defaultNumDec)
    End Function
#End Region
#Region "Property Changed Event handler"
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
#Region "Range Checks"
    Protected Function CheckLimit(ByVal value As Double, ByVal limits As Double()) As Boolean
        ' Both ends are inclusive, and limits needs at least two elements. For example, 5 against
        ' {0, 5} gives True.
        Return value >= limits(0) And value <= limits(1)
    End Function
#End Region
End Class
