Imports System.IO
Imports System.Reflection
Imports Clock.Components.ViewModels
Imports Xunit

''' <summary>
''' 001 wizard and model layer: managers writing the chip's bit fields. DevCommWrapper's device model
''' starts a WPF timer, so each BitFieldContainer here is bound by hand to a field of a small map.
''' </summary>
Public Class WizardTests

    Private Shared Function Field(name As String, width As Integer, dflt As String) As XElement
        Return <field acronym=<%= name %> bitfieldType="HW" visibility="Public">
                   <width><%= width %></width><enum format="x" default=<%= dflt %>/><access mode="RW"/>
                   <UISettings uiFormat="RANGE" dataFormat="UNSIGNED"><toolTip/></UISettings>
               </field>
    End Function

    Private Shared Function Ptr(field As String, width As Integer, regBit As Integer) As XElement
        Return <fieldPointer mappedToBitfield=<%= field %>><width><%= width %></width>
                   <regStartOffset><%= regBit %></regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer>
    End Function

    Private Shared ReadOnly MapXml As XElement =
        <module acronym="T"><module-data>
            <%= Field("pd", 1, "1") %><%= Field("divide", 6, "0") %><%= Field("half_divide", 1, "0") %>
            <register acronym="r100"><address>0x100</address><width>8</width><%= Ptr("pd", 1, 0) %><%= Ptr("half_divide", 1, 1) %></register>
            <register acronym="r101"><address>0x101</address><width>8</width><%= Ptr("divide", 6, 0) %></register>
        </module-data></module>

    Private ReadOnly vm As New MapClockViewModel(MapXml, "pd")

    ''' <summary>A BitFieldContainer bound to the map's field, as SyncBitField binds it.</summary>
    Private Function Bf(name As String) As AD9546.BitFieldContainer
        Dim c = Blank(Of AD9546.BitFieldContainer)()
        SetField(c, GetType(AD9546.BitFieldContainer), "_clkVm", vm)
        SetField(c, GetType(AD9546.BitFieldContainer), "_bitfield", vm.GetBitField(name))
        SetField(c, GetType(AD9546.BitFieldContainer), "_exists", True)
        SetField(c, GetType(AD9546.BitFieldContainer), "_jsonname", name)
        Return c
    End Function

    Private Function Value(name As String) As Integer
        Return CInt(vm.GetBitField(name).Data)
    End Function

    ''' <summary>A tree node holding the given bit fields and levels, as its constructor fills it.</summary>
    Private Shared Function Node(Of T As AD9546.hierarchyContainer)(name As String, fields As AD9546.BitFieldContainer(), levels As AD9546.hierarchyContainer()) As T
        Dim n = Blank(Of T)()
        Dim h = GetType(AD9546.hierarchyContainer)
        SetField(n, h, "_jsonname", name)
        SetField(n, h, "_index", "")
        SetField(n, h, "_BitFields", fields.ToDictionary(Function(f) f.JsonName))
        SetField(n, h, "_Levels", levels.ToDictionary(Function(l) l.JsonName))
        SetField(n, h, "_Arrays", New Dictionary(Of String, AD9546.hierarchyContainer()))
        h.GetMethod("SyncExists", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(n, Nothing)
        Return n
    End Function

    <Fact>
    Public Sub SetupJsonOfTheTreeLoadsBackIntoTheBitFields()
        Dim receiver = Node(Of AD9546.refs_receiverContainer)("Receiver", {Bf("pd")}, {})
        Dim top = Node(Of AD9546.refsContainer)("Refs", {Bf("divide")}, {receiver})
        vm.GetBitField("pd").Data = New DortaTor.Common.BitVector(1, 0)
        vm.GetBitField("divide").Data = New DortaTor.Common.BitVector(6, 45)

        Dim sw As New StringWriter()
        top.ConfigJson(New Newtonsoft.Json.JsonTextWriter(sw), False)
        Assert.Equal("{""divide"":""45"",""Receiver"":{""pd"":""0""}}", sw.ToString())

        vm.GetBitField("pd").Data = New DortaTor.Common.BitVector(1, 1)
        vm.GetBitField("divide").Data = New DortaTor.Common.BitVector(6, 0)
        Assert.Empty(top.loadFromJson(Newtonsoft.Json.Linq.JToken.Parse(sw.ToString())))
        Assert.Equal(0, Value("pd"))
        Assert.Equal(45, Value("divide"))
    End Sub

    <Fact>
    Public Sub EnablingAReferenceClearsItsPowerDown()
        Dim ref = Blank(Of AD9546.refsContainer)()
        ref.receiver = Blank(Of AD9546.refs_receiverContainer)()
        ref.receiver.ref_tdc_a_pd = Bf("pd")
        Dim mgr = Blank(Of AD9546.RefPrimaryManager)()
        SetField(mgr, GetType(AD9546.RefCommonManager), "apiRef", ref)

        mgr.ToggleEnable()
        Assert.Equal(0, Value("pd"))
    End Sub

    <Fact>
    Public Sub AnOddHalfDivideWritesTheIntegerPartAndTheHalfBit()
        Dim div = Blank(Of AD9546.channel_distribution_dividerContainer)()
        div.divide = Bf("divide")
        div.half_divide = Bf("half_divide")
        Dim mgr = Blank(Of AD9546.DistributionChannelManager)()
        SetField(mgr, GetType(AD9546.DistributionChannelManager), "divRef", div)

        mgr.Divide = "/13.5"
        Assert.Equal(13, Value("divide"))
        Assert.Equal(1, Value("half_divide"))
    End Sub

    ''' <summary>Load Results on the aux refs: a pin's function code is read back (pyWizBitfieldParam.Sync2Value),
    ''' compared with the reference's decimal code and written again (Load).</summary>
    <Fact>
    Public Sub AFieldReadBackIntoTheBufferLoadsUnchanged()
        Dim field = Bf("divide")
        vm.GetBitField("divide").Data = New DortaTor.Common.BitVector(6, 45)
        field.SyncBuffered2Value()
        Assert.Equal("45", field.BufferedValue)
        field.LoadBufferedValue()
        Assert.Equal(45, Value("divide"))
    End Sub

    ''' <summary>Calculate: the planner scales a reference and a DPLL frequency to integers of the same
    ''' ratio, from which it builds R, N, FRAC and MOD.</summary>
    <Fact>
    Public Sub ThePlannerScalesDecimalFrequenciesToExactIntegers()
        Dim planner As New AD9546.Wizard
        planner._refstr(0) = "2.01"   ' 2.01 * 100 is 200.99999999999997 in floating point
        planner._dpllstr(0) = "1"
        Assert.Equal({New Numerics.BigInteger(201), New Numerics.BigInteger(100)}, CType(planner.integerize(0, 0), Numerics.BigInteger()))
    End Sub

    ''' <summary>Save wizard inputs: a duty cycle deviation that differs from the accepted one is
    ''' saved as the whole part of the accepted value, which may be negative.</summary>
    <Fact>
    Public Sub ASavedDutyCycleDeviationIsTheWholePartOfTheAcceptedValue()
        Dim param As New AD9546.pyWizInputParam("mod0", "DutyCycleDeviation", "0")
        param.BufferedValue = "-2"
        param.Value = "-2.5"
        Dim sw As New StringWriter()
        Dim writer As Newtonsoft.Json.JsonWriter = New Newtonsoft.Json.JsonTextWriter(sw)
        writer.WriteStartObject()
        param.JsonStr(writer)
        writer.WriteEndObject()
        Assert.Equal("{""DutyCycleDeviation"":""-2""}", sw.ToString())
    End Sub
End Class
