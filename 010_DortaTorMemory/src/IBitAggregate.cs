namespace DortaTor.Memory
{
    using System;
    using DortaTor.Common;

    /// <summary>
    /// A run of bits that slices bind to: a bit field on the source side, a register on the target
    /// side.
    /// </summary>
    public interface IBitAggregate
    {
        int Length { get; }

        BitVector Data { get; set; }

        event EventHandler DataChanged;

        /// <summary>
        /// Sets the bits of one section, leaving the other bits as they are.
        /// </summary>
        void SetSection(BitVector.Section section, BitVector value);
    }
}
