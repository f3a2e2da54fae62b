namespace DortaTor.Memory
{
    using System;
    using DortaTor.Common;

    public enum BitFieldAccessType
    {
        ReadWrite,
        ReadOnly,
        WriteOnly
    }

    /// <summary>
    /// How a bit field is implemented: its default data, access, visibility and whether the chip
    /// really has it.
    /// </summary>
    public class BitImplementation
    {
        /// <param name="isSoftwareDefined">True for a field the chip's hardware really has.</param>
        public BitImplementation(BitVector defaultData, bool isSoftwareDefined, BitFieldAccessType accessType, bool isVisible)
        {
            DefaultData = defaultData;
            IsSoftwareDefined = isSoftwareDefined;
            AccessType = accessType;
            Visible = isVisible;
        }

        public BitVector DefaultData { get; private set; }

        /// <summary>
        /// True when the field is defined in the software's map, that is the hardware really has
        /// it; the memory map factory drops the other fields.
        /// </summary>
        public bool IsSoftwareDefined { get; private set; }

        public BitFieldAccessType AccessType { get; private set; }

        public bool Visible { get; private set; }
    }
}
