/*
 * Shows a BitField as text: GetData returns the string form of the field's data, and SetData
 * parses a string back into a BitVector.
 */
namespace DortaTor.Memory.BitFields
{
    using System;
    using DortaTor.Common;

    public class StringUISettings : BitFieldUISettings
    {
        public StringUISettings(BitFieldUIControlType controlType, string toolTip)
            : base(controlType, toolTip)
        {
        }

        public override object GetData(BitField field)
        {
            return field.Data.ToString();
        }

        public override void SetData(BitField field, object value)
        {
            // Non-string values are ignored, and an exception from parsing is swallowed before the
            // assignment runs, so the field keeps its previous data.
            try
            {
                if (value is string)
                {
                    field.Data = BitVector.Parse((string)value);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
