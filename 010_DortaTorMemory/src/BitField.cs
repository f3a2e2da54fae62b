namespace DortaTor.Memory
{
    using DortaTor.Common;
    using DortaTor.Memory.BitFields;

    /// <summary>
    /// A named field whose bits live in one or more registers, reached through its slices. The
    /// data starts cleared; the map factory writes the implementation's default into it.
    /// </summary>
    public class BitField : BitAggregate, IMapComponent
    {
        public BitField(string name, MapComponentDocumentation documentation, int length,
                        BitImplementation implementation, BitFieldUISettings uiSettings)
            : base(name, documentation, new BitVector(length))
        {
            Implementation = implementation;
            UISettings = uiSettings;
        }

        public BitImplementation Implementation { get; private set; }

        public BitFieldUISettings UISettings { get; private set; }

        /// <summary>
        /// Binds the slice's source side to this field, at the field bit offset.
        /// </summary>
        public void AddSlice(BitSlice slice, int fieldOffset)
        {
            slice.SourceBinding = new SliceBinding(this, slice.GetSection(fieldOffset));
            Slices.Add(slice);
        }

        protected override SliceBinding OwnBinding(BitSlice slice)
        {
            return slice.SourceBinding;
        }

        protected override SliceBinding OtherBinding(BitSlice slice)
        {
            return slice.TargetBinding;
        }
    }
}
