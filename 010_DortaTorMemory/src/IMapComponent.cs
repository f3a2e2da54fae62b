namespace DortaTor.Memory
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A named part of a memory map (bit field, register, functional group or map) and the parts
    /// it is tied to.
    /// </summary>
    public interface IMapComponent
    {
        string Name { get; }

        MapComponentDocumentation Documentation { get; }

        /// <summary>
        /// The components this one is tied to: a field's registers, a register's fields, a group's
        /// fields and sub-groups, a map's items.
        /// </summary>
        IEnumerable<IMapComponent> Components { get; }
    }
}
