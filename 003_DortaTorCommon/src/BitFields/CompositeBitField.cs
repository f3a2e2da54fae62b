using System;
using System.Collections.Generic;
using System.Linq;
using DortaTor.Common.DataFields;

namespace DortaTor.Common.BitFields
{
    /// <summary>
    /// Defines a base class for classes that mantain a collection of instances of the <see cref="IBitField"/> interface in a <see cref="BitFieldDictionary"/> object.
    /// </summary>
    /// <remarks>
    /// This class is useful because its properties and methods completely define the behavior of a data field that consists of more than one individual data fields.
    /// <para>
    /// The length of the aggregation is passed to the constructor, thus leaving the deriving classes the task of determining the length of the whole.
    /// </para>
    /// <para>
    /// Fields are added using the methods provided in this class. The <see cref="Fields"/> property provides a useful organization of the aggregating fields. This
    /// dictionary is exposed, so clients can directly use the <see cref="Fields"/> to insert or remove fields.
    /// <note type="tip">In general, to retrieve the initial data use the whole default field. If the initial data has been changed and the default structure/aggregation must be
    /// retrieved, the fields that make the data should be individually retrieved, by iterating over the fields, as in the following example:
    /// <code>
    /// foreach (IBitField field in compositeBitField.Fields.Values)
    /// {
    ///     // use the field.
    /// }
    /// </code>
    /// </note>
    /// </para>
    /// </remarks>
    public abstract class CompositeBitField : CompositeDataField<BitVector>, IBitField
    {
        #region Member Fields

        // The length of the data fiel

        private int _length;
        // this dictionary defines the object model
        private BitFieldDictionary _fields;

        #endregion

        #region Construction

        /// <summary>
        /// Constructs a new instance of a <see cref="CompositeBitField"/>.
        /// </summary>
        /// <param name="name">The name of the field.</param>
        /// <param name="description">The description of the field.</param>
        /// <param name="length">Specifies the length of this bit field.</param>
        /// <remarks>
        /// This constructor sets up local members including the aggregation data structure <see cref="Fields"/> to be used.
        /// </remarks>
        protected CompositeBitField(string name, string description, int length)
            : base(name, description)
        {
            _length = length;
            // Each composite owns its own dictionary, and handlers are hooked before any field can
            // be added.
            _fields = new BitFieldDictionary();

            // Cleared is not handled; detaching from the fields must happen while they are still
            // present.
            _fields.Clearing += new EventHandler(_fields_Clearing);
            _fields.ValueAdded += new EventHandler<BitFieldEventArgs>(_fields_ValueAdded);
            _fields.ValueRemoved += new EventHandler<BitFieldEventArgs>(_fields_ValueRemoved);
        }
        #endregion

        #region Fields
        /// <summary>
        /// Gets the dictionary object that defines this bit field.
        /// </summary>
        /// <value>
        /// The aggregation as defined by the <see cref="BitFieldDictionary"/> class.
        /// </value>
        public BitFieldDictionary Fields
        {
            get
            {
                return _fields;
            }
        }
        /// <summary>
        /// Adds a bit field to <see cref="Fields"/> at the specified section.
        /// </summary>
        /// <param name="section">The section of the bit vector this composite consists of.</param>
        /// <param name="field">The IBitField to associate with the specified section.</param>
        /// <remarks>
        /// This method adds the specified field to the <see cref="Fields"/> collection at the specified section.
        /// <note type="tip">The fields that are added using this method should not necessarily align with the entire length of the bit vector. Clients only need
        /// to align them if the default data determines how they do align.</note>
        /// </remarks>
        public void AddField(BitVector.Section section, IBitField field)
        {
            _fields.Add(section, field);
        }
        /// <summary>
        /// Adds a bit field to <see cref="Fields"/> at the specified section.
        /// </summary>
        /// <param name="high">The high bit of the section to use as the key.</param>
        /// <param name="low">The low bit of the section to use as the key.</param>
        /// <param name="field">The IBitField to associate with the specified section.</param>
        /// <remarks>
        /// This method adds the specified field to the <see cref="Fields"/> collection at the specified section.
        /// <note type="tip">The fields that are added using this method should not necessarily align with the entire length of the bit vector. Clients only need
        /// to align them if the default data determines how they do align.</note>
        /// </remarks>
        public void AddField(int high, int low, IBitField field)
        {
            // The section is given high bit first; for example, high 7 and low 4 makes a four-bit
            // section.
            _fields.Add(BitVector.CreateSection(high, low), field);
        }
        /// <summary>
        /// Adds a bit field to <see cref="Fields"/> at the specified section.
        /// </summary>
        /// <param name="index">A single bit section, the specified field takes that bit only.</param>
        /// <param name="field">The bit field to add.</param>
        /// <remarks>
        /// This method adds the specified field to the <see cref="Fields"/> collection at the specified section.
        /// <note type="tip">The fields that are added using this method take a single bit of the aggregation.
        /// Therefore this method only works when the specified <paramref name="field"/> is one bit wide.</note>
        /// </remarks>
        public void AddField(int index, IBitField field)
        {
            _fields.Add(BitVector.CreateSection(index), field);
        }

        /// <summary>
        /// Adds a bit field to <see cref="Fields"/> at the specified beginning bit and whose length is determined by the specified field. This is useful when you specify
        /// a field that is a few bits wide, but that needs to be added to for example, a burst. In such a case, you will specify the first bit, and the bit field added will
        /// fill out the rest.
        /// </summary>
        /// <param name="low">The bit to start the field.</param>
        /// <param name="field">The field which is to span across a few bits.</param>
        public void AddFullField(int low, IBitField field)
        {
            // The high bit is derived from the field length; for example, low 8 with a field
            // length of 4 gives bits 11 down to 8.
            _fields.Add(BitVector.CreateSection(low + field.Length - 1, low), field);
        }
        #endregion

        #region Composite Parts Access
        /// <summary>
        /// Gets the length of the data of this instance.
        /// </summary>
        public int Length
        {
            get
            {
                return _length;
            }
        }
        #endregion
        #region Default Data Members

        /// <summary>
        /// Gets the default data calculated from the provided <see cref="Fields"/>.
        /// </summary>
        /// <returns>An instance of a BitVector, initialized to the default data of <see cref="Fields"/>.</returns>
        /// <remarks>
        /// This operation simply iterates over the <see cref="Fields"/> and retrieves the default data at each iteration, and the default data is technically assigned
        /// to each field in the data structure.
        /// </remarks>
        protected override BitVector GetDefaultData()
        {
            // Bits not covered by any section stay at their initial value in the new vector of the
            // composite's length.
            BitVector vector = new BitVector(_length);

            foreach (KeyValuePair<BitVector.Section, IBitField> pair in _fields)
                vector[pair.Key] = pair.Value.DefaultData;

            return vector;
        }
        #endregion

        #region Composite Read Write Members
        /// <summary>
        /// Gets a bit vector that represents the result after reading, or writing.
        /// </summary>
        /// <returns></returns>
        /// <remarks>
        /// The idea of the data is that the sub fields are read. Rather, they can be assigned this by users of this class. The
        /// assignment is such that each sections defined in this <see cref="Fields"/> are assigned the data of the respective field.
        /// </remarks>
        protected override BitVector GetData()
        {
            BitVector vector = new BitVector(_length);

            foreach (KeyValuePair<BitVector.Section, IBitField> pair in _fields)
                vector[pair.Key] = pair.Value.Data;

            return vector;
        }
        /// <summary>
        /// Sets the data in the sub data fields added to <see cref="Fields"/>.
        /// </summary>
        /// <param name="data">The data that is assigned in the respective sections for the sub bit fields.</param>
        protected override void SetData(BitVector data)
        {
            foreach (KeyValuePair<BitVector.Section, IBitField> pair in _fields)
                pair.Value.Data = data[pair.Key];
        }

        /// <summary>
        /// Gets an enumerator that iterates over the fields in <see cref="Fields"/>.
        /// </summary>
        /// <returns>An enumerator that iterates over the fields in <see cref="Fields"/>.</returns>
        public override IEnumerator<IDataField<BitVector>> GetEnumerator()
        {
            // Sub-fields are enumerated in dictionary order, which sets the order in which Assert
            // and Reset visit them.
            return _fields.Values.Cast<IDataField<BitVector>>().GetEnumerator();
        }
        #endregion

        #region Added/Removed Events

        /// <summary>
        /// Called after a bit field has been added to <see cref="Fields"/>.
        /// </summary>
        /// <param name="e">A BitFieldEventArgs containing the bit field that was added.</param>
        protected virtual void OnFieldAdded(BitFieldEventArgs e)
        {
        }
        /// <summary>
        /// Called after a bit field has been removed from <see cref="Fields"/>.
        /// </summary>
        /// <param name="e">A BitFieldEventArgs containing the bit field that was removed.</param>
        protected virtual void OnFieldRemoved(BitFieldEventArgs e)
        {
        }
        #endregion

        #region Event Handlers

        private void _fields_Clearing(object sender, EventArgs e)
        {
            // Clearing runs before the entries are removed, since the handlers can only be
            // detached while the fields can still be enumerated.
            foreach (KeyValuePair<BitVector.Section, IBitField> pair in _fields)
            {
                pair.Value.DataAsserted -= new EventHandler(_field_DataAsserted);
                pair.Value.DataChanged -= new EventHandler(_field_DataChanged);
            }
        }
        private void _fields_ValueAdded(object sender, BitFieldEventArgs e)
        {
            // Forwarding sub-field notices lets a change to any single field raise the composite's
            // own DataChanged.
            e.Field.DataAsserted += new EventHandler(_field_DataAsserted);
            e.Field.DataChanged += new EventHandler(_field_DataChanged);

            OnFieldAdded(e);
        }
        private void _fields_ValueRemoved(object sender, BitFieldEventArgs e)
        {
            // Detaching keeps a removed field from still raising events on this composite.
            e.Field.DataAsserted -= new EventHandler(_field_DataAsserted);
            e.Field.DataChanged -= new EventHandler(_field_DataChanged);

            OnFieldRemoved(e);
        }

        private void _field_DataAsserted(object sender, EventArgs e)
        {
            NotifyFieldDataAsserted();
        }
        private void _field_DataChanged(object sender, EventArgs e)
        {
            NotifyFieldDataChanged();
        }
        #endregion
    }
}
