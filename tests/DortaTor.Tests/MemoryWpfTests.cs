/*
 * Builds a small functional map by hand and checks its WPF view models. Groups are wrapped in
 * FunctionalGroupHandler with child group names, and ModifyMap with FunctionalMapHierarchyBuilder
 * links those names into a tree that FunctionalMapViewModel then exposes by name. One check edits
 * a field through its view model, and the other focuses it and receives a context request on the
 * top-level map.
 */
using System.Collections.Generic;
using DortaTor.Common;
using DortaTor.Memory;
using DortaTor.Memory.BitFields;
using DortaTor.Memory.Maps;
using DortaTor.Memory.Wpf.ViewModels;
using Xunit;

namespace DortaTor.Tests
{
    public class MemoryWpfTests
    {
        static MapComponentDocumentation Doc(string displayName)
        {
            return new MapComponentDocumentation(displayName, "", "", "");
        }

        // A map with group "ctrl" holding sub-group "sub_grp" with field "pll_en", linked the way the map factory links them.
        static FunctionalMapViewModel MapViewModel(out BitField field)
        {
            // A 4-bit read-write field starting at zero, shown as a text box.
            field = new BitField("pll_en", Doc("PLL enable"), 4,
                new BitImplementation(new BitVector(4), true, BitFieldAccessType.ReadWrite, true),
                new StringUISettings(BitFieldUIControlType.TextBox, "Enables the PLL."));
            var sub = new FunctionalGroup("sub_grp", Doc(" "), "horizontal", -1, -1, false, new[] { field });
            var ctrl = new FunctionalGroup("ctrl", Doc(""), "vertical", 800, 600, true, new BitField[0]);
            var map = new GenericMap<IFunctionalGroup>("groups", Doc(""), new IFunctionalGroup[]
            {
                new FunctionalGroupHandler(ctrl, new[] { "sub_grp" }),
                new FunctionalGroupHandler(sub, new string[0]),
            });
            // The child link from ctrl to sub_grp exists only as a name until this step, and the
            // later lookup of sub_grp under ctrl depends on it.
            map.ModifyMap(new FunctionalMapHierarchyBuilder());
            return new FunctionalMapViewModel(map);
        }

        [Fact]
        public void FieldEditedThroughMapViewModelReachesBitFieldAndNotifies()
        {
            BitField field;
            FunctionalMapViewModel map = MapViewModel(out field);
            FunctionalGroupViewModel sub = map.Groups["ctrl"].Groups["sub_grp"];
            BitFieldViewModel fieldVm = sub.Fields["pll_en"];
            var changed = new List<string>();
            fieldVm.PropertyChanged += (s, e) => changed.Add(e.PropertyName);

            // The text is read as hex, so "a" stores 10 in the field and reads back as "a".
            // Exactly one PropertyChanged, for Data, is raised.
            fieldVm.Data = "a";

            Assert.Equal(10, (int)field.Data);
            Assert.Equal("a", fieldVm.Data);
            Assert.Equal(new[] { "Data" }, changed);
        }

        [Fact]
        public void FocusedFieldRequestsContextFromTheMap()
        {
            BitField field;
            FunctionalMapViewModel map = MapViewModel(out field);
            MapContextEventArgs request = null;
            // The handler sits on the top-level map, so the request raised by a field two groups
            // down must arrive there, carrying the underlying BitField itself.
            map.RequestMapContext += (s, e) => request = e;

            map.Groups["ctrl"].Groups["sub_grp"].Fields["pll_en"].IsFocused = true;

            Assert.Same(field, request.MapComponent);
            Assert.True(request.IsContextRequested);
        }
    }
}
