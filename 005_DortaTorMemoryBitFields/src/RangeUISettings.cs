namespace DortaTor.Memory.BitFields
{
    using System;
    using DortaTor.Common;

    /// <summary>
    /// A numeric field shown in display units: display = raw * scale + offset, raw being signed
    /// (two's complement) when IsSigned.
    /// </summary>
    public class RangeUISettings : BitFieldUISettings
    {
        private double _scale;
        private long _minimum;
        private long _maximum;

        public RangeUISettings(BitFieldUIControlType controlType, string toolTip, bool isSigned, string units,
                               double scale, double offset, long minimum, long maximum, long increment)
            : base(controlType, toolTip)
        {
            IsSigned = isSigned;
            _scale = scale;
            DisplayOffset = offset;
            _minimum = minimum;
            _maximum = maximum;
        }

        public double DisplayOffset { get; private set; }

        public double DisplayMinimum
        {
            get { return _minimum * _scale + DisplayOffset; }
        }

        public double DisplayMaximum
        {
            get { return _maximum * _scale + DisplayOffset; }
        }

        public override object GetData(BitField field)
        {
            long raw = (long)field.Data;
            if (IsSigned && field.Length < 64 && raw >= 1L << (field.Length - 1))
            {
                raw -= 1L << field.Length;
            }
            return raw * _scale + DisplayOffset;
        }

        /// <summary>
        /// Converts a display value (number or text) back to the raw value, rounded. Values that
        /// do not convert leave field.Data unchanged.
        /// </summary>
        public override void SetData(BitField field, object value)
        {
            try
            {
                long raw = (long)Math.Round((Convert.ToDouble(value) - DisplayOffset) / _scale);
                field.Data = BitVector.Parse(unchecked((ulong)raw).ToString("X"), 16, field.Length);
            }
            catch (Exception)
            {
            }
        }
    }
}
