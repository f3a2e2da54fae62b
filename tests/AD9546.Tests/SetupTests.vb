Imports System.IO
Imports System.Reflection
Imports Clock.Components.ViewModels
Imports Xunit

''' <summary>
''' 001 setups (File › Save/Load Json Setup, Save Non-Default Json): the "bitfields" section as
''' SaveSetupJson and LoadSetupJsonFile write and read it through the container tree. The .stp
''' files (FileIO), the EEPROM save and LOAD ALL / READ ALL (DevCommWrapper) need the WPF runtime.
''' </summary>
Public Class SetupTests

    ''' <summary>
    ''' Three 6-bit fields, each alone in the low bits of one register (0x100 to 0x102); "s" alone
    ''' is SIGNED, so its all-ones value 0x3F reads as -1.
    ''' </summary>
    Private Shared ReadOnly MapXml As XElement =
        <module acronym="T"><module-data>
            <%= From f In {"d0", "d1", "s"} Select
                <field acronym=<%= f %> bitfieldType="HW" visibility="Public">
                    <width>6</width><enum format="x" default="0"/><access mode="RW"/>
                    <UISettings uiFormat="RANGE" dataFormat=<%= If(f = "s", "SIGNED", "UNSIGNED") %>><toolTip/></UISettings>
                </field> %>
            <register acronym="r100"><address>0x100</address><width>8</width>
                <fieldPointer mappedToBitfield="d0"><width>6</width><regStartOffset>0</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer></register>
            <register acronym="r101"><address>0x101</address><width>8</width>
                <fieldPointer mappedToBitfield="d1"><width>6</width><regStartOffset>0</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer></register>
            <register acronym="r102"><address>0x102</address><width>8</width>
                <fieldPointer mappedToBitfield="s"><width>6</width><regStartOffset>0</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer></register>
        </module-data></module>

    Private ReadOnly vm As New MapClockViewModel(MapXml, "d0")

    ''' <summary>
    ''' fieldValues alternates name and value, so ("_a", 1, "_b", 2) sets two fields; looking them
    ''' up on the given type reaches fields a base class declares.
    ''' </summary>
    Private Shared Function Blank(Of T)(type As Type, ParamArray fieldValues As Object()) As T
        Dim o = TestSupport.Blank(Of T)()
        For i = 0 To fieldValues.Length - 1 Step 2
            SetField(o, type, CStr(fieldValues(i)), fieldValues(i + 1))
        Next
        Return o
    End Function

    ''' <summary>A BitFieldContainer saved as jsonName and bound to the map's field, as SyncBitField binds it.</summary>
    Private Function Bf(field As String, jsonName As String) As AD9546.BitFieldContainer
        ' The JSON key comes from _jsonname rather than the map's field name, so two fields can
        ' both save as "Divide".
        Return Blank(Of AD9546.BitFieldContainer)(GetType(AD9546.BitFieldContainer), "_clkVm", vm, "_bitfield", vm.GetBitField(field), "_exists", True, "_jsonname", jsonName)
    End Function

    ''' <summary>A tree node as its constructor fills it: bit fields, arrays of levels, then SyncExists.</summary>
    Private Shared Function Node(name As String, index As String, fields As AD9546.BitFieldContainer(), arrays As Dictionary(Of String, AD9546.hierarchyContainer())) As AD9546.hierarchyContainer
        ' The node is a refsContainer with only its hierarchyContainer fields set; bit fields are
        ' keyed by JsonName, and it has no levels.
        Dim n = Blank(Of AD9546.refsContainer)(GetType(AD9546.hierarchyContainer), "_jsonname", name, "_index", index,
            "_BitFields", fields.ToDictionary(Function(f) f.JsonName), "_Levels", New Dictionary(Of String, AD9546.hierarchyContainer), "_Arrays", arrays)
        ' SyncExists runs last, after the fields it reads are filled.
        GetType(AD9546.hierarchyContainer).GetMethod("SyncExists", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(n, Nothing)
        Return n
    End Function

    ''' <summary>
    ''' Each value becomes a 6-bit vector, so 0x3F for "s" sets all six bits.
    ''' </summary>
    Private Sub SetValues(d0 As Integer, d1 As Integer, s As Integer)
        vm.GetBitField("d0").Data = New DortaTor.Common.BitVector(6, d0)
        vm.GetBitField("d1").Data = New DortaTor.Common.BitVector(6, d1)
        vm.GetBitField("s").Data = New DortaTor.Common.BitVector(6, s)
    End Sub

    Private Shared Function Save(top As AD9546.hierarchyContainer, includeDefaults As Boolean) As String
        Dim sw As New StringWriter()
        ' With includeDefaults False, fields still at their map default are left out.
        top.ConfigJson(New Newtonsoft.Json.JsonTextWriter(sw), includeDefaults)
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub NonDefaultSetupHoldsOnlyChangedFieldsAndFullSetupLoadsBackIntoEachArrayElement()
        Dim channels = {Node("Ch", "0", {Bf("d0", "Divide")}, New Dictionary(Of String, AD9546.hierarchyContainer())),
                        Node("Ch", "1", {Bf("d1", "Divide")}, New Dictionary(Of String, AD9546.hierarchyContainer()))}
        Dim top = Node("Top", "", {Bf("s", "Skew")}, New Dictionary(Of String, AD9546.hierarchyContainer()) From {{"Ch", channels}})
        ' d0 = 0 equals its default, so the non-default save gives channel 0 only its _index,
        ' while d1 = 45 and s = 0x3F differ and appear.
        SetValues(0, 45, &H3F)

        ' Skew is written as "-1" because the field is signed, and each array element keeps its
        ' _index even when it has no other entry.
        Assert.Equal("{""Skew"":""-1"",""Ch"":[{""_index"":""0""},{""_index"":""1"",""Divide"":""45""}]}", Save(top, False))
        Dim full = Save(top, True)
        Assert.Equal("{""Skew"":""-1"",""Ch"":[{""_index"":""0"",""Divide"":""0""},{""_index"":""1"",""Divide"":""45""}]}", full)

        ' All three fields are moved off the saved values, so the load below must restore each
        ' one.
        SetValues(7, 0, 0)
        ' loadFromJson returns the errors met, and none are expected; the Divide of each array
        ' element goes back to the field that element is bound to.
        Assert.Empty(top.loadFromJson(Newtonsoft.Json.Linq.JToken.Parse(full)))
        Assert.Equal({0, 45, &H3F}, {"d0", "d1", "s"}.Select(Function(f) CInt(vm.GetBitField(f).Data)).ToArray())
        ' The message shown after a load that met no error.
        Assert.Equal("Config file loaded successfully!", New AD9546.ConfigFileLoadResults().Message)
    End Sub
End Class
