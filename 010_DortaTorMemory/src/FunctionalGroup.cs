namespace DortaTor.Memory
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// A named group of bit fields and sub-groups, with the layout hints the UI uses.
    /// </summary>
    public interface IFunctionalGroup : IMapComponent
    {
        IEnumerable<BitField> Fields { get; }

        IEnumerable<IFunctionalGroup> Groups { get; }

        /// <summary>"horizontal" or another layout name.</summary>
        string Orientation { get; }

        /// <summary>-1 when no limit is given.</summary>
        double MaxWidth { get; }

        /// <summary>-1 when no limit is given.</summary>
        double MaxHeight { get; }

        bool isTabbed { get; }
    }

    public class FunctionalGroup : IFunctionalGroup
    {
        public FunctionalGroup(string name, MapComponentDocumentation documentation, string layout,
                               double maxWidth, double maxHeight, bool isTabbed, IEnumerable<BitField> fields)
        {
            Name = name;
            Documentation = documentation;
            Orientation = layout;
            MaxWidth = maxWidth;
            MaxHeight = maxHeight;
            this.isTabbed = isTabbed;
            Fields = fields.ToList();
            Groups = new List<IFunctionalGroup>();
        }

        public string Name { get; private set; }

        public MapComponentDocumentation Documentation { get; private set; }

        public IEnumerable<BitField> Fields { get; private set; }

        /// <summary>
        /// The sub-groups, each a <see cref="FunctionalGroup"/>; set by the map's hierarchy
        /// builder.
        /// </summary>
        public IEnumerable<IFunctionalGroup> Groups { get; internal set; }

        public string Orientation { get; private set; }

        public double MaxWidth { get; private set; }

        public double MaxHeight { get; private set; }

        public bool isTabbed { get; private set; }

        public IEnumerable<IMapComponent> Components
        {
            get { return Fields.Cast<IMapComponent>().Concat(Groups); }
        }
    }

    /// <summary>
    /// A group read from a map file whose sub-groups are still known only by name. The map's
    /// hierarchy builder links the names and puts the group itself in the map.
    /// </summary>
    public class FunctionalGroupHandler : IFunctionalGroup
    {
        public FunctionalGroupHandler(FunctionalGroup group, IEnumerable<string> subGroupNames)
        {
            Group = group;
            SubGroupNames = subGroupNames;
        }

        public FunctionalGroup Group { get; private set; }

        public IEnumerable<string> SubGroupNames { get; private set; }

        public string Name { get { return Group.Name; } }

        public MapComponentDocumentation Documentation { get { return Group.Documentation; } }

        public IEnumerable<IMapComponent> Components { get { return Group.Components; } }

        public IEnumerable<BitField> Fields { get { return Group.Fields; } }

        public IEnumerable<IFunctionalGroup> Groups { get { return Group.Groups; } }

        public string Orientation { get { return Group.Orientation; } }

        public double MaxWidth { get { return Group.MaxWidth; } }

        public double MaxHeight { get { return Group.MaxHeight; } }

        public bool isTabbed { get { return Group.isTabbed; } }
    }
}
