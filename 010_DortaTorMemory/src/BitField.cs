namespace DortaTor.Memory
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using DortaTor.Common;
    using DortaTor.Memory.BitFields;

    /// <summary>
    /// A named field whose bits live in one or more registers, reached through its slices. The
    /// data starts cleared; the map factory writes the implementation's default into it.
    /// </summary>
    public class BitField : IMapComponent, IBitAggregate
    {
        private BitVector _data;

        public BitField(string name, MapComponentDocumentation documentation, int length,
                        BitImplementation implementation, BitFieldUISettings uiSettings)
        {
            Name = name;
            Documentation = documentation;
            Implementation = implementation;
            UISettings = uiSettings;
            Slices = new List<BitSlice>();
            _data = new BitVector(length);
        }

        public event EventHandler DataChanged;

        public string Name { get; private set; }

        public MapComponentDocumentation Documentation { get; private set; }

        public BitImplementation Implementation { get; private set; }

        public BitFieldUISettings UISettings { get; private set; }

        public List<BitSlice> Slices { get; private set; }

        public int Length
        {
            get { return _data.Length; }
        }

        /// <summary>
        /// Gets or sets the field's bits. A new value is fitted to Length, pushed through the
        /// slices into the registers' data, and then DataChanged is raised. An equal value changes
        /// nothing and raises nothing.
        /// </summary>
        public BitVector Data
        {
            get { return _data; }
            set
            {
                BitVector data = new BitVector(Length, value);
                if (data != _data)
                {
                    _data = data;
                    foreach (BitSlice slice in Slices.ToList())
                    {
                        if (slice.TargetBinding != null)
                        {
                            slice.TargetBinding.Aggregate.SetSection(slice.TargetBinding.Section, data[slice.SourceBinding.Section]);
                        }
                    }
                    if (DataChanged != null)
                    {
                        DataChanged(this, EventArgs.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// The registers the field's slices are bound to.
        /// </summary>
        public IEnumerable<IMapComponent> Components
        {
            get
            {
                return Slices.Where(slice => slice.TargetBinding != null)
                             .Select(slice => (IMapComponent)slice.TargetBinding.Aggregate);
            }
        }

        /// <summary>
        /// Binds the slice's source side to this field, at the field bit offset.
        /// </summary>
        public void AddSlice(BitSlice slice, int fieldOffset)
        {
            slice.SourceBinding = new SliceBinding(this, slice.GetSection(fieldOffset));
            Slices.Add(slice);
        }

        public void SetSection(BitVector.Section section, BitVector value)
        {
            BitVector data = new BitVector(_data);
            data[section] = value;
            Data = data;
        }
    }
}
