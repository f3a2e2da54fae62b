using System;

namespace DortaTor.Common.DataFields
{
    /// <summary>
    /// Represents a named field of data with a default value.
    /// </summary>
    /// <typeparam name="TData">The type of the data.</typeparam>
    public interface IDataField<TData> : IDisplayInfo
    {
        /// <summary>Gets or sets the data.</summary>
        TData Data { get; set; }
        /// <summary>Gets the default data.</summary>
        TData DefaultData { get; }
        /// <summary>Notifies listeners that the current data is committed.</summary>
        void Assert();
        /// <summary>Sets the data back to the default data.</summary>
        void Reset();
        /// <summary>Occurs when the data is asserted.</summary>
        event EventHandler DataAsserted;
        /// <summary>Occurs when the data changes.</summary>
        event EventHandler DataChanged;
    }
}
