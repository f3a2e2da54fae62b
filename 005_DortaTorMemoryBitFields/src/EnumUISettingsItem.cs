/*
 * Pairs a numeric value with the text shown for it; ToString returns that text, so a list control
 * that displays the item shows its display name rather than the type name.
 */
namespace DortaTor.Memory.BitFields
{
    using System;
    using System.ComponentModel;

    public class EnumUISettingsItem : INotifyPropertyChanged
    {
        public EnumUISettingsItem(ulong value, string displayName)
        {
            Value = value;
            DisplayName = displayName;
        }

        public ulong Value { get; private set; }

        public string DisplayName { get; private set; }

        public override string ToString()
        {
            return DisplayName;
        }

        #region INotifyPropertyChanged Members
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion
    }
}
