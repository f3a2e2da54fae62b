namespace DortaTor.Memory
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using DortaTor.Common;

    /// <summary>
    /// An addressed register whose bits are shared with bit fields through its slices.
    /// </summary>
    public class Register : IRegister, IMapComponent, IBitAggregate
    {
        private BitVector _data;

        public Register(string name, MapComponentDocumentation documentation, int address, BitVector data)
        {
            Name = name;
            Documentation = documentation;
            Address = address;
            Slices = new List<BitSlice>();
            _data = new BitVector(data);
        }

        public Register(string name, int address, BitVector data)
            : this(name, new MapComponentDocumentation(string.Empty, string.Empty, string.Empty, string.Empty), address, data)
        {
        }

        public event EventHandler DataChanged;

        public string Name { get; private set; }

        public MapComponentDocumentation Documentation { get; private set; }

        public int Address { get; private set; }

        public List<BitSlice> Slices { get; private set; }

        /// <summary>
        /// The width given by the constructor's data.
        /// </summary>
        public int Length
        {
            get { return _data.Length; }
        }

        /// <summary>
        /// Gets or sets the register's bits. A new value is fitted to Length, pushed through the
        /// slices into the bound fields' data, and then DataChanged is raised. An equal value
        /// changes nothing and raises nothing.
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
                        if (slice.SourceBinding != null)
                        {
                            slice.SourceBinding.Aggregate.SetSection(slice.SourceBinding.Section, data[slice.TargetBinding.Section]);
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
        /// The bit fields bound to the register's slices.
        /// </summary>
        public IEnumerable<IMapComponent> Components
        {
            get
            {
                return Slices.Where(slice => slice.SourceBinding != null)
                             .Select(slice => (IMapComponent)slice.SourceBinding.Aggregate);
            }
        }

        /// <summary>
        /// Binds the slice's target side to this register, at the register bit offset.
        /// </summary>
        public void AddSlice(BitSlice slice, int registerOffset)
        {
            slice.TargetBinding = new SliceBinding(this, slice.GetSection(registerOffset));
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
