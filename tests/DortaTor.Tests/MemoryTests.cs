/*
 * Builds a MemoryMap from the inline CODA XML with CodaMemoryMapFactory and checks it. Registers
 * take their addresses and default data from the fields mapped into them. Only HW fields enter the
 * field map, and functional groups form a tree. Writes to a field split into every register it
 * spans, and a register write updates each field it holds. Load parses the XML (optionally
 * altered), and Item fetches a component by unique name.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using DortaTor.Common;
using DortaTor.Memory;
using DortaTor.Memory.BitFields;
using DortaTor.Memory.Coda.Beta;
using DortaTor.Memory.Enumerables;
using DortaTor.Memory.Maps;
using Xunit;

public class MemoryTests
{
    // SPAN (12 bits) sits in R0 bits 7..4 (its bits 3..0) and R1 (its bits 11..4); SWF is not type HW.
    private const string Coda = @"<module acronym='T'><module-data>
<field acronym='LO' bitfieldType='HW'><width>4</width><enum format='x' default='5'/><access mode='RW'/><UISettings uiFormat='RANGE' dataFormat='U'><toolTip/><offset>1</offset></UISettings></field>
<field acronym='SPAN' bitfieldType='HW'><width>12</width><enum format='x' default='ABC'/><access mode='R'/><UISettings uiFormat='X'><toolTip/></UISettings></field>
<field acronym='MODE' bitfieldType='HW'><width>2</width><enum format='b' default='10'><literal value='00'>A</literal><literal value='0x2'>B</literal></enum><access/><UISettings uiFormat='ENUMERATION'><toolTip/></UISettings></field>
<field acronym='SWF' bitfieldType='SW'><width>1</width><enum format='b' default='1'/><access/><UISettings uiFormat='X'><toolTip/></UISettings></field>
<register acronym='R0'><address>0x10</address><width>8</width>
 <fieldPointer mappedToBitfield='LO'><width>4</width><regStartOffset>0</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer>
 <fieldPointer mappedToBitfield='SPAN'><width>4</width><regStartOffset>4</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer></register>
<register acronym='R1'><address>11</address><width>8</width>
 <fieldPointer mappedToBitfield='SPAN'><width>8</width><regStartOffset>0</regStartOffset><bitStartOffset>4</bitStartOffset></fieldPointer></register>
<register acronym='R2'><address>12</address><width>8</width>
 <fieldPointer mappedToBitfield='MODE'><width>2</width><regStartOffset>0</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer>
 <fieldPointer mappedToBitfield='SWF'><width>1</width><regStartOffset>7</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer></register>
<functionalGroup acronym='TOP'><groupBitfield acronym='LO'/><containsFunctionalGroup acronym='SUB'/></functionalGroup>
<functionalGroup acronym='SUB' layout='horizontal'><groupBitfield acronym='SPAN'/><groupBitfield acronym='SWF'/></functionalGroup>
</module-data></module>";

    /// <summary>
    /// Each call builds a new map, so changes made by one test never reach another.
    /// </summary>
    private static MemoryMap Load(string xml = Coda)
    {
        return new CodaMemoryMapFactory().GenerateObject(XElement.Parse(xml));
    }

    private static T Item<T>(GenericMap<T> map, string name) where T : IMapComponent
    {
        return map.MapItems.Single(item => item.Name == name);
    }

    [Fact]
    public void CodaMapHasRegistersFieldsDefaultsAndGroupTree()
    {
        MemoryMap map = Load();
        // Addresses are read as hex even without 0x: "11" is 17 and "12" is 18. Data comes from
        // the field defaults. R0 holds SPAN's low nibble C over LO's 5, giving c5. R1 holds SPAN
        // bits 11..4, giving ab. R2 holds SWF's 1 at bit 7 plus MODE's binary 10, giving 82, so
        // the SW field's default still reaches the register.
        Assert.Equal(new[] { "R0:16:c5", "R1:17:ab", "R2:18:82" },
            map.RegisterMap.MapItems.Select(r => r.Name + ":" + r.Address + ":" + r.Data.ToString()));
        Assert.Equal(new[] { "LO:5", "SPAN:abc", "MODE:2" },
            map.BitFieldMap.MapItems.Select(f => f.Name + ":" + f.Data.ToString()));
        BitField mode = Item(map.BitFieldMap, "MODE");
        // MODE's value 2 matches the literal written as 0x2, so it displays as B.
        Assert.Equal("B", mode.UISettings.GetData(mode).ToString());
        Assert.Equal(BitFieldAccessType.ReadOnly, Item(map.BitFieldMap, "SPAN").Implementation.AccessType);

        IFunctionalGroup top = Item(map.FunctionalGroupMap, "TOP");
        IFunctionalGroup sub = Item(map.FunctionalGroupMap, "SUB");
        Assert.Same(sub, Assert.IsType<FunctionalGroup>(Assert.Single(top.Groups)));
        Assert.Equal("horizontal", sub.Orientation);
        Assert.Equal(new[] { "SPAN" }, sub.Fields.Select(f => f.Name));
        // LO lies in R0, and SPAN, reached through SUB, lies in R0 and R1. R0 is listed once, and
        // R2 is absent because SWF is not in the map.
        Assert.Equal(new[] { "R0", "R1" }, new MapComponentContextEnumerable<Register>(top).Select(r => r.Name));
    }

    [Fact]
    public void OnlyHardwareFieldsStayAndRegistersKeepTheOthersSlices()
    {
        MemoryMap map = Load();
        Assert.DoesNotContain(map.BitFieldMap.MapItems, f => f.Name == "SWF");
        Register r2 = Item(map.RegisterMap, "R2");
        // R2's second slice belongs to SWF. It is marked not software accessible, yet its binding
        // still reaches the SWF BitField even though that field left the map.
        Assert.Equal(new[] { true, false }, r2.Slices.Select(s => s.isSoftwareAccessible));
        Assert.Equal("SWF", ((BitField)r2.Slices[1].SourceBinding.Aggregate).Name);
    }

    [Fact]
    public void WritingFieldSpanningTwoRegistersChangesBoth()
    {
        MemoryMap map = Load();
        Register r0 = Item(map.RegisterMap, "R0"), r1 = Item(map.RegisterMap, "R1");
        int changes = 0;
        r0.DataChanged += (s, e) => changes++;
        r1.DataChanged += (s, e) => changes += 10;

        // 0x123 splits its low nibble 3 into R0 bits 7..4, giving 0x35 with LO's 5 kept, and its
        // bits 11..4 into R1, giving 0x12. A total of 11 means each register raised DataChanged
        // exactly once.
        Item(map.BitFieldMap, "SPAN").Data = 0x123;

        Assert.Equal("35", r0.Data.ToString());
        Assert.Equal("12", r1.Data.ToString());
        Assert.Equal(11, changes);
        Assert.Equal("5", Item(map.BitFieldMap, "LO").Data.ToString());
    }

    [Fact]
    public void WritingRegisterUpdatesItsFields()
    {
        MemoryMap map = Load();
        BitField span = Item(map.BitFieldMap, "SPAN");
        int changes = 0;
        span.DataChanged += (s, e) => changes++;

        // R0 0x9E puts 9 into SPAN's bits 3..0, turning abc into ab9, and puts e into LO. SPAN
        // reports one change even though only part of it moved.
        Item(map.RegisterMap, "R0").Data = 0x9E;

        Assert.Equal("ab9", span.Data.ToString());
        Assert.Equal("e", Item(map.BitFieldMap, "LO").Data.ToString());
        Assert.Equal(1, changes);
    }

    [Fact]
    public void RangeFieldShowsAndTakesDisplayValues()
    {
        MemoryMap map = Load();
        BitField lo = Item(map.BitFieldMap, "LO");
        // With offset 1, raw 5 shows as 6.0 and the 4-bit maximum 15 shows as 16. Entering 10
        // stores raw 9, so R0 becomes c9 with SPAN's nibble c unchanged.
        Assert.Equal(6.0, lo.UISettings.GetData(lo));
        Assert.Equal(16.0, ((RangeUISettings)lo.UISettings).DisplayMaximum);

        lo.UISettings.SetData(lo, "10");

        Assert.Equal("c9", Item(map.RegisterMap, "R0").Data.ToString());
    }

    [Fact]
    public void FieldWithoutAccessElementIsRejected()
    {
        // Removing LO's access element makes the factory fail with a null dereference.
        Assert.Throws<NullReferenceException>(() => Load(Coda.Replace("<access mode='RW'/>", "")));
    }

    [Fact]
    public void FieldWithoutUiFormatGetsStringSettings()
    {
        // The replace drops uiFormat from both SPAN and SWF; SPAN then falls back to
        // StringUISettings.
        MemoryMap map = Load(Coda.Replace(" uiFormat='X'", ""));
        Assert.IsType<StringUISettings>(Item(map.BitFieldMap, "SPAN").UISettings);
    }
}
