namespace DortaTor.Memory.BitFields
{
    using System;
    using DortaTor.Common;

    /// <summary>
    /// A one-bit field shown as true or false; an active-low field reads true when its bit is 0.
    /// </summary>
    public class BooleanUISettings : BitFieldUISettings
    {
        private bool _isActiveHigh;

        public BooleanUISettings(BitFieldUIControlType controlType, string toolTip, bool isActiveHigh)
            : base(controlType, toolTip)
        {
            _isActiveHigh = isActiveHigh;
        }

        public override object GetData(BitField field)
        {
            return (bool)field.Data == _isActiveHigh;
        }

        /// <summary>
        /// Values that do not convert to bool leave field.Data unchanged.
        /// </summary>
        public override void SetData(BitField field, object value)
        {
            try
            {
                field.Data = Convert.ToBoolean(value) == _isActiveHigh;
            }
            catch (Exception)
            {
            }
        }
    }
}
