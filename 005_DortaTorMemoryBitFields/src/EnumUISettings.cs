namespace DortaTor.Memory.BitFields
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using DortaTor.Common;

    /// <summary>
    /// A field shown as a choice among labelled values.
    /// </summary>
    public class EnumUISettings : BitFieldUISettings
    {
        public EnumUISettings(BitFieldUIControlType controlType, string toolTip, List<EnumUISettingsItem> items)
            : base(controlType, toolTip)
        {
            Items = new ObservableCollection<EnumUISettingsItem>(items);
        }

        public ObservableCollection<EnumUISettingsItem> Items { get; private set; }

        /// <summary>
        /// The item whose value the field holds, or null when no item has it.
        /// </summary>
        public override object GetData(BitField field)
        {
            ulong value = (ulong)field.Data;
            return Items.FirstOrDefault(item => item.Value == value);
        }

        /// <summary>
        /// Writes the value of the given item; other values leave field.Data unchanged.
        /// </summary>
        public override void SetData(BitField field, object value)
        {
            EnumUISettingsItem item = value as EnumUISettingsItem;
            if (item != null)
            {
                field.Data = BitVector.Parse(item.Value.ToString("X"), 16, field.Length);
            }
        }
    }
}
