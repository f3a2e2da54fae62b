using System;
using System.Collections.Generic;
using System.Linq;

namespace DortaTor.Common.BitFields
{
    /// <summary>
    /// Provides a dictionary that is used to map sections of bit vectors to bit fields.
    /// </summary>
    public sealed class BitFieldDictionary : IDictionary<BitVector.Section, IBitField>
    {
        #region Instance Members
        #region Member Fields
        /// <summary>
        /// Contains the sections and bit fields associated with this instance.
        /// </summary>
        private Dictionary<BitVector.Section, IBitField> _dictionary;
        #endregion

        #region Constructors
        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        /// <remarks>
        /// The only thing this constructor actually does is create the internal dictionary, that is retrieved from the <see cref="Dictionary"/> property.
        /// </remarks>
        public BitFieldDictionary()
        {
            _dictionary = new Dictionary<BitVector.Section,IBitField>();
        }
        #endregion

        #region Events
        /// <summary>
        /// These events are internal so that the owning composite field can hook and unhook
        /// sub-fields as they enter and leave the dictionary.
        /// </summary>
        internal event EventHandler<BitFieldEventArgs> ValueAdded;
        internal event EventHandler<BitFieldEventArgs> ValueRemoved;

        /// <summary>
        /// Clearing fires before the entries are removed, so handlers can still enumerate them;
        /// Cleared fires after.
        /// </summary>
        internal event EventHandler Clearing;
        internal event EventHandler Cleared;
        #endregion

        #region Properties
        private Dictionary<BitVector.Section, IBitField> Dictionary
        {
            get
            {
                return _dictionary;
            }
        }
        private ICollection<KeyValuePair<BitVector.Section, IBitField>> Collection
        {
            get
            {
                return ((ICollection<KeyValuePair<BitVector.Section, IBitField>>)(Dictionary));
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Determines whether the BitFieldDictionary contains a specific value.
        /// </summary>
        /// <param name="value"></param>
        /// <returns>
        /// True if this object contains the specified value, otherwise false.
        /// </returns>
        public bool ContainsValue(IBitField value)
        {
            return Dictionary.ContainsValue(value);
        }
        #region Events
        private void OnValueAdded(BitFieldEventArgs e)
        {
            if (ValueAdded != null)
                ValueAdded(this, e);
        }
        private void OnValueRemoved(BitFieldEventArgs e)
        {
            if (ValueRemoved != null)
                ValueRemoved(this, e);
        }
        private void OnCleared(EventArgs e)
        {
            if (Cleared != null)
                Cleared(this, e);
        }
        private void OnClearing(EventArgs e)
        {
            if (Clearing != null)
                Clearing(this, e);
        }
        #endregion
        #endregion
        #endregion

        #region Direct Interface Implementations

        /// <summary>
        /// Adds an element with the provided key and value to the dictionary.
        /// </summary>
        /// <param name="key">The object to use as the key of the element to add.</param>
        /// <param name="value">The object to use as the value of the element to add.</param>
        /// <remarks>
        /// Use this method to insert a bit field into an association with a particular section of a bit vector. This dictionary is used to map
        /// sections of bit vectors to different bit fields.
        /// </remarks>
        public void Add(BitVector.Section key, IBitField value)
        {
            // The dictionary add runs first, so a duplicate key throws before any ValueAdded
            // notice is raised.
            Dictionary.Add(key, value);
            OnValueAdded(new BitFieldEventArgs(value));
        }
        /// <summary>
        /// Determines whether the dictionary contains an element with the specified key.
        /// </summary>
        /// <param name="key">The key to locate in the dictionary.</param>
        /// <returns>True if the dictionary contains an element with the key, otherwise false.</returns>
        public bool ContainsKey(BitVector.Section key)
        {
            return Dictionary.ContainsKey(key);
        }
        /// <summary>
        /// Gets a collection containing the keys of the dictionary.
        /// </summary>
        public ICollection<BitVector.Section> Keys
        {
            get
            {
                return Dictionary.Keys;
            }
        }
        /// <summary>
        /// Removes the element with the specified key from the dictionary.
        /// </summary>
        /// <param name="key">The key of the element to remove.</param>
        /// <returns>True if the element is successfully removed, otherwise false.
        /// This value is also returned if key was not found in the original dictionary.</returns>
        public bool Remove(BitVector.Section key)
        {
            IBitField field;
            // The old field is read before removal because the removal notice must carry it and it
            // cannot be looked up afterwards.
            Dictionary.TryGetValue(key, out field);

            if (Dictionary.Remove(key))
            {
                // A key mapped to a null field is removed without a notice, since there is no
                // field to unsubscribe from.
                if (field != null)
                    OnValueRemoved(new BitFieldEventArgs(field));

                return true;
            }
            return false;
        }
        /// <summary>
        /// Gets the value associated with the specified key.
        /// </summary>
        /// <param name="key">The key whose value to get.</param>
        /// <param name="value">When this method returns, the value associated with the specified key, if the key is found,
        /// otherwise, the default value for the type of the value parameter. This parameter is passed uninitialized.</param>
        /// <returns>True if the object that implements IDictionary contains an element with the specified key, otherwise false.</returns>
        public bool TryGetValue(BitVector.Section key, out IBitField value)
        {
            return Dictionary.TryGetValue(key, out value);
        }
        /// <summary>
        /// Gets a collection containing the values in the dictionary.
        /// </summary>
        public ICollection<IBitField> Values
        {
            get
            {
                return Dictionary.Values;
            }
        }
        /// <summary>
        /// Gets or sets the element with the specified key.
        /// </summary>
        /// <param name="key">The key of the element to get or set.</param>
        /// <value>The element with the specified key.</value>
        public IBitField this[BitVector.Section key]
        {
            get
            {
                return Dictionary[key];
            }
            set
            {
                // The displaced field is captured so listeners can detach from it before the new
                // value is announced.
                IBitField field;
                Dictionary.TryGetValue(key, out field);

                Dictionary[key] = value;

                // Replacing a key raises a removal for the old field and then an addition for the
                // new one; a fresh key raises only the addition.
                if (field != null)
                    OnValueRemoved(new BitFieldEventArgs(field));
                
                // Setting the same field again under its own key raises a removal and an addition
                // for that one field, so its handlers end up attached once.
                OnValueAdded(new BitFieldEventArgs(value));
            }
        }

        /// <summary>
        /// Adds an item to the dictionary.
        /// </summary>
        /// <param name="item">The object to add to the collection.</param>
        void ICollection<KeyValuePair<BitVector.Section, IBitField>>.Add(KeyValuePair<BitVector.Section, IBitField> item)
        {
            // This explicit interface path still raises ValueAdded, so adding through the
            // collection interface also wires up the field.
            Collection.Add(item);
            OnValueAdded(new BitFieldEventArgs(item.Value));
        }
        /// <summary>
        /// Removes all items from the dictionary.
        /// </summary>
        public void Clear()
        {
            // No ValueRemoved notice is raised per entry on clear; listeners must use Clearing to
            // detach from all fields.
            OnClearing(new EventArgs());
            Collection.Clear();
            OnCleared(new EventArgs());
        }
        /// <summary>
        /// Determines whether the dictionary contains a specific value.
        /// </summary>
        /// <param name="item">The object to locate.</param>
        /// <returns>True if item is found in the dictionary, otherwise false.</returns>
        bool ICollection<KeyValuePair<BitVector.Section, IBitField>>.Contains(KeyValuePair<BitVector.Section, IBitField> item)
        {
            return Collection.Contains(item);
        }
        /// <summary>
        /// Copies the elements of the dictionary into an array, starting at a particular index.
        /// </summary>
        /// <param name="array"></param>
        /// <param name="arrayIndex"></param>
        void ICollection<KeyValuePair<BitVector.Section, IBitField>>.CopyTo(KeyValuePair<BitVector.Section, IBitField>[] array, int arrayIndex)
        {
            Collection.CopyTo(array, arrayIndex);
        }
        /// <summary>
        /// Gets the number of elements contained in the dictionary.
        /// </summary>
        public int Count
        {
            get
            {
                return Collection.Count;
            }
        }
        /// <summary>
        /// Gets a value indicating whether the dictionary is read-only.
        /// </summary>
        bool ICollection<KeyValuePair<BitVector.Section, IBitField>>.IsReadOnly
        {
            get
            {
                return Collection.IsReadOnly;
            }
        }
        /// <summary>
        /// Removes the first occurrence of a specific object from the dictionary.
        /// </summary>
        /// <param name="item">The object to remove from the dictionary.</param>
        /// <returns>True if item is successfully removed, otherwise false. This method also returns false if item was not
        /// found in the original dictionary.</returns>
        bool ICollection<KeyValuePair<BitVector.Section, IBitField>>.Remove(KeyValuePair<BitVector.Section, IBitField> item)
        {
            // Removal by pair succeeds only when both key and value match, and only then is a
            // notice raised.
            if (Collection.Remove(item))
            {
                OnValueRemoved(new BitFieldEventArgs(item.Value));
                return true;
            }
            return false;
        }
        /// <summary>
        /// Returns an enumerator that iterates through the collection.
        /// </summary>
        /// <returns>An enumerator than can be used to iterate through the collection.</returns>
        public IEnumerator<KeyValuePair<BitVector.Section, IBitField>> GetEnumerator()
        {
            // The raw enumerator is returned; changing the dictionary while enumerating throws as
            // with any Dictionary.
            return Dictionary.GetEnumerator();
        }
        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        /// <returns>An enumerator that can be used to iterate through the collection.</returns>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return Dictionary.GetEnumerator();
        }

        #endregion
    }
}
