/*
 * Abstract base for the UI settings of a bit field: it fixes the control type and tooltip at
 * construction, and subclasses convert a BitField's data to and from a UI value through GetData
 * and SetData.
 */
namespace DortaTor.Memory.BitFields
{
    using System;
    using System.ComponentModel;

    public abstract class BitFieldUISettings : INotifyPropertyChanged
    {
        protected BitFieldUISettings(BitFieldUIControlType controlType, string toolTip)
        {
            ControlType = controlType;
            ToolTip = toolTip;
            // Every instance starts unsigned; only a subclass can change this, through the
            // protected setter.
            IsSigned = false;
        }

        public BitFieldUIControlType ControlType { get; private set; }

        public string ToolTip { get; private set; }

        public bool IsSigned { get; protected set; }

        public abstract object GetData(BitField field);

        public abstract void SetData(BitField field, object value);

        protected virtual void RaisePropertyChanged(string propertyName)
        {
            // Skips raising the event when no handler is subscribed.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #region INotifyPropertyChanged Members
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion
    }
}
