namespace DortaTor.Memory
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using DortaTor.Common;

    /// <summary>
    /// The named bits shared between a bit field and its registers: each slice binds a section on this
    /// side to a section on the other side (a field's registers, a register's fields).
    /// </summary>
    public abstract class BitAggregate : IBitAggregate
    {
        private BitVector _data;

        protected BitAggregate(string name, MapComponentDocumentation documentation, BitVector data)
        {
            Name = name;
            Documentation = documentation;
            Slices = new List<BitSlice>();
            _data = data;
        }

        public event EventHandler DataChanged;

        public string Name { get; private set; }

        public MapComponentDocumentation Documentation { get; private set; }

        public List<BitSlice> Slices { get; private set; }

        public int Length
        {
            get { return _data.Length; }
        }

        /// <summary>
        /// Gets or sets the bits. A new value is fitted to Length, pushed through the slices into the
        /// other side's data, and then DataChanged is raised. An equal value changes nothing and
        /// raises nothing.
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
                        SliceBinding other = OtherBinding(slice);
                        if (other != null)
                        {
                            other.Aggregate.SetSection(other.Section, data[OwnBinding(slice).Section]);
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
        /// The components on the other side of the slices.
        /// </summary>
        public IEnumerable<IMapComponent> Components
        {
            get
            {
                return Slices.Select(OtherBinding).Where(binding => binding != null)
                             .Select(binding => (IMapComponent)binding.Aggregate);
            }
        }

        public void SetSection(BitVector.Section section, BitVector value)
        {
            BitVector data = new BitVector(_data);
            data[section] = value;
            Data = data;
        }

        /// <summary>
        /// The slice's binding on this side.
        /// </summary>
        protected abstract SliceBinding OwnBinding(BitSlice slice);

        /// <summary>
        /// The slice's binding on the other side, or null while it has none.
        /// </summary>
        protected abstract SliceBinding OtherBinding(BitSlice slice);
    }
}
