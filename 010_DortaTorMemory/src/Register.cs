namespace DortaTor.Memory
{
    using DortaTor.Common;

    /// <summary>
    /// An addressed register whose bits are shared with bit fields through its slices.
    /// </summary>
    public class Register : BitAggregate, IRegister, IMapComponent
    {
        public Register(string name, MapComponentDocumentation documentation, int address, BitVector data)
            : base(name, documentation, new BitVector(data))
        {
            Address = address;
        }

        public Register(string name, int address, BitVector data)
            : this(name, new MapComponentDocumentation(string.Empty, string.Empty, string.Empty, string.Empty), address, data)
        {
        }

        public int Address { get; private set; }

        /// <summary>
        /// Binds the slice's target side to this register, at the register bit offset.
        /// </summary>
        public void AddSlice(BitSlice slice, int registerOffset)
        {
            slice.TargetBinding = new SliceBinding(this, slice.GetSection(registerOffset));
            Slices.Add(slice);
        }

        protected override SliceBinding OwnBinding(BitSlice slice)
        {
            return slice.TargetBinding;
        }

        protected override SliceBinding OtherBinding(BitSlice slice)
        {
            return slice.SourceBinding;
        }
    }
}
