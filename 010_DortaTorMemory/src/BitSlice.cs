namespace DortaTor.Memory
{
    using System;
    using DortaTor.Common;

    /// <summary>
    /// A run of bits shared by a bit field (source) and a register (target). Each binding stays
    /// null until the field or register adds the slice.
    /// </summary>
    public class BitSlice
    {
        public BitSlice(int length)
        {
            Length = length;
        }

        public int Length { get; private set; }

        /// <summary>
        /// Whether the slice's field is software defined (copied from the field's implementation).
        /// </summary>
        public bool isSoftwareAccessible { get; set; }

        /// <summary>The bit field side.</summary>
        public SliceBinding SourceBinding { get; internal set; }

        /// <summary>The register side.</summary>
        public SliceBinding TargetBinding { get; internal set; }

        /// <summary>
        /// The section of Length bits that starts at the offset.
        /// </summary>
        internal BitVector.Section GetSection(int offset)
        {
            return BitVector.CreateSection(offset + Length - 1, offset);
        }
    }
}
