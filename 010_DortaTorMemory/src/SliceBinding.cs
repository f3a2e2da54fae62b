namespace DortaTor.Memory
{
    using System;
    using DortaTor.Common;

    /// <summary>
    /// One end of a <see cref="BitSlice"/>: the aggregate and the section of its bits that the
    /// slice covers.
    /// </summary>
    public class SliceBinding
    {
        public SliceBinding(IBitAggregate aggregate, BitVector.Section section)
        {
            Aggregate = aggregate;
            Section = section;
        }

        public IBitAggregate Aggregate { get; private set; }

        public BitVector.Section Section { get; private set; }
    }
}
