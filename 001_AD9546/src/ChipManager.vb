' Builds the top-level manager tree from the chip's register container: the system clock, the
' multifunction pins, the input sources built on those pins, and one ChannelManager per channel. A
' change in the system clock's VCO frequency is copied to every channel's DPLL UserFreq. The
' temperature register is turned into a display string. JSON save and load cover only the managers
' in the inputs dictionary, keyed by their Name.
Imports AD9546.Globals
Imports DortaTor.Memory
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System

Public Class ChipManager
    Inherits BaseManager

    ''' <summary>
    ''' Keyed by manager Name; Dictionary.Add throws if two managers share a name.
    ''' </summary>
    Private inputs As New Dictionary(Of String, BaseManager)

    Protected apiRef As Container

    Public SystemClock As SystemClockManager
    Public Mpins As MpinGroupManager
    Public InputSources As InputSourcesManager
    Public Channels As New List(Of ChannelManager)
    Public Sub New(ByRef chip As Container)
        apiRef = chip

        SystemClock = New SystemClockManager(apiRef.sysclk, apiRef)
        Children.Add(SystemClock)
        inputs.Add(SystemClock.Name, SystemClock)

        ' Must exist before InputSources, whose constructor takes it.
        Mpins = New MpinGroupManager(apiRef.mpins)
        Children.Add(Mpins)
        InputSources = New InputSourcesManager(apiRef, Mpins)
        Children.Add(InputSources)
        inputs.Add(InputSources.Name, InputSources)

        For Each c In apiRef._channel
            Channels.Add(New ChannelManager(c, apiRef))
            Children.Add(Channels.Last)
        Next

        ' Handlers and register events are hooked only after all children exist;
        ' ConfigureEventDictionary must run before InitializeEvents.
        AddHandler SystemClock.VcoFrequencyChanged, AddressOf SystemClockVcoChanged
        ConfigureEventDictionary()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()

        EventConnections.Add(apiRef.temp_sensor.temperature, AddressOf TemperatureBitfield)
    End Sub

    Protected Sub SystemClockVcoChanged(fvco As Double)
        For Each ch In Channels
            ch.Dpll.UserFreq = fvco
        Next
    End Sub

    Private Sub TemperatureBitfield(reg As Register)
        ' The reading is signed and scaled by 1/128. For example, 3200 gives "Die Temp: 25.00 C"
        ' and -256 gives -2.00.
        Dim bf As Int16 = CType(apiRef.temp_sensor.temperature.BitField.Data, Int16)
        If TemperatureBitfieldValue <> bf Then
            TemperatureBitfieldValue = bf
            Temperature = "Die Temp: " & FormatNumber((bf / 128), 2) & " C"
            NotifyPropertyChanged("Temperature")
        End If
    End Sub

    Public Property Temperature As String = ""

    Public Property DeviceName As String = PRODUCT_NAME

    Public Property TemperatureBitfieldValue As Int16 = 0

    Public Overrides Sub JsonSave(ByRef writer As JsonWriter)
        ' Output is wrapped in a "UserInputs" object, but JsonLoad takes the inner object, whose
        ' keys are manager names.
        writer.WritePropertyName("UserInputs")
        writer.WriteStartObject()

        For Each inputmgr In inputs.Values
            writer.WritePropertyName(inputmgr.Name)
            inputmgr.JsonSave(writer)
        Next
        writer.WriteEndObject()

    End Sub

    Public Overrides Sub JsonLoad(json As JObject)
        For Each jproperty In json
            ' Unknown keys are skipped.
            If inputs.ContainsKey(jproperty.Key) Then
                inputs(jproperty.Key).JsonLoad(jproperty.Value)
            End If
        Next
    End Sub
End Class
