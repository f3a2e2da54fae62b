using System;
using System.Numerics;
using System.Text;

namespace DortaTor.Common
{
    /// <summary>
    /// Represents a sequence of bits of any length, bit 0 being the least significant.
    /// </summary>
    /// <remarks>
    /// Two vectors are equal when their values are equal, whatever their lengths.
    /// </remarks>
    public class BitVector
    {
        #region Nested Types
        /// <summary>
        /// Identifies the bits from <see cref="High"/> down to <see cref="Low"/>, both included.
        /// </summary>
        public struct Section : IEquatable<Section>
        {
            private readonly int _high;
            private readonly int _low;

            internal Section(int high, int low)
            {
                _high = high;
                _low = low;
            }

            /// <summary>Gets the index of the highest bit.</summary>
            public int High { get { return _high; } }
            /// <summary>Gets the index of the lowest bit.</summary>
            public int Low { get { return _low; } }

            public bool Equals(Section other) { return _high == other._high && _low == other._low; }
            public override bool Equals(object obj) { return obj is Section && Equals((Section)obj); }
            public override int GetHashCode() { return (_high << 16) ^ _low; }
            public override string ToString() { return _high + ":" + _low; }
        }
        #endregion

        #region Member Fields
        private readonly int _length;
        private BigInteger _value;
        #endregion

        #region Constructors
        /// <summary>Constructs a vector of the given length with all bits cleared.</summary>
        public BitVector(int length)
        {
            _length = length;
        }
        /// <summary>Constructs a vector from bytes, data[0] holding bits 7..0.</summary>
        public BitVector(byte[] data)
            : this(8 * data.Length, data)
        {
        }
        /// <summary>Constructs a copy of another vector.</summary>
        public BitVector(BitVector other)
            : this(other._length, other._value)
        {
        }
        /// <summary>Constructs a vector of the given length holding the value.</summary>
        public BitVector(int length, int value)
            : this(length, new BigInteger(value))
        {
        }
        /// <summary>Constructs a vector of the given length with every bit set to the value.</summary>
        public BitVector(int length, bool value)
            : this(length, value ? -BigInteger.One : BigInteger.Zero)
        {
        }
        /// <summary>Constructs a vector of the given length from bytes, data[0] holding bits 7..0.</summary>
        public BitVector(int length, byte[] data)
            : this(length, new BigInteger(data, true, false))
        {
        }
        /// <summary>Constructs a vector of the given length from another, truncated or zero-extended.</summary>
        public BitVector(int length, BitVector value)
            : this(length, value._value)
        {
        }
        private BitVector(int length, BigInteger value)
        {
            _length = length;
            _value = value & _Mask(length);
        }
        #endregion

        #region Properties
        /// <summary>Gets the number of bits.</summary>
        public int Length
        {
            get { return _length; }
        }
        /// <summary>Gets or sets the bits of a section.</summary>
        public BitVector this[Section section]
        {
            get
            {
                int length = section.High - section.Low + 1;
                return new BitVector(length, _value >> section.Low);
            }
            set
            {
                int length = section.High - section.Low + 1;
                BigInteger mask = _Mask(length) << section.Low;
                _value = ((_value & ~mask) | ((value._value << section.Low) & mask)) & _Mask(_length);
            }
        }
        /// <summary>Gets or sets one bit.</summary>
        public BitVector this[int index]
        {
            get { return this[CreateSection(index)]; }
            set { this[CreateSection(index)] = value; }
        }
        /// <summary>Gets or sets the bits from high down to low.</summary>
        public BitVector this[int high, int low]
        {
            get { return this[CreateSection(high, low)]; }
            set { this[CreateSection(high, low)] = value; }
        }
        #endregion

        #region Methods
        /// <summary>Creates a section of one bit.</summary>
        public static Section CreateSection(int index)
        {
            return new Section(index, index);
        }
        /// <summary>Creates a section of the bits from high down to low.</summary>
        public static Section CreateSection(int high, int low)
        {
            return new Section(high, low);
        }
        /// <summary>Parses hexadecimal digits, as <see cref="ToString()"/> writes them, four bits a digit.</summary>
        public static BitVector Parse(string s)
        {
            return Parse(s, 16, 4 * s.Length);
        }
        /// <summary>Parses digits in base 2 or 16 into a vector of the given length.</summary>
        public static BitVector Parse(string s, int numberBase, int length)
        {
            int bitsPerDigit = numberBase == 2 ? 1 : numberBase == 16 ? 4 : 0;
            if (bitsPerDigit == 0)
                throw new ArgumentOutOfRangeException("numberBase");
            if (s.Length == 0)
                throw new FormatException();
            BigInteger value = BigInteger.Zero;
            foreach (char c in s)
            {
                int digit = Convert.ToInt32(c.ToString(), 16);
                if (digit >= numberBase)
                    throw new FormatException();
                value = (value << bitsPerDigit) | digit;
            }
            return new BitVector(length, value);
        }
        /// <summary>Returns the bytes, the low byte first.</summary>
        public byte[] ToBytes()
        {
            byte[] bytes = new byte[(_length + 7) / 8];
            byte[] value = _value.ToByteArray(true, false);
            Array.Copy(value, bytes, Math.Min(value.Length, bytes.Length));
            return bytes;
        }
        /// <summary>Returns a new vector with the bit order reversed.</summary>
        public BitVector Reverse()
        {
            BitVector result = new BitVector(_length);
            for (int i = 0; i < _length; i++)
                if (!(_value >> i).IsEven)
                    result._value |= BigInteger.One << (_length - 1 - i);
            return result;
        }
        /// <summary>Returns the value as hexadecimal digits, without prefix.</summary>
        public override string ToString()
        {
            return ToString(16);
        }
        /// <summary>Returns the value as digits in base 2 or 16, without prefix, one digit for each bit or four bits.</summary>
        public string ToString(int numberBase)
        {
            int bitsPerDigit = numberBase == 2 ? 1 : numberBase == 16 ? 4 : 0;
            if (bitsPerDigit == 0)
                throw new ArgumentOutOfRangeException("numberBase");
            int digits = (_length + bitsPerDigit - 1) / bitsPerDigit;
            StringBuilder text = new StringBuilder(digits);
            for (int i = digits - 1; i >= 0; i--)
                text.Append("0123456789abcdef"[(int)((_value >> (i * bitsPerDigit)) & (numberBase - 1))]);
            return text.ToString();
        }
        public override bool Equals(object obj)
        {
            BitVector other = obj as BitVector;
            return other != null && _value == other._value;
        }
        public override int GetHashCode()
        {
            return _value.GetHashCode();
        }
        private static BigInteger _Mask(int length)
        {
            return (BigInteger.One << Math.Max(length, 0)) - 1;
        }
        #endregion

        #region Operators
        /// <summary>Joins two vectors, the left operand in the high-order bits.</summary>
        public static BitVector operator +(BitVector high, BitVector low)
        {
            return new BitVector(high._length + low._length, (high._value << low._length) | low._value);
        }
        public static bool operator ==(BitVector a, BitVector b)
        {
            if (ReferenceEquals(a, null))
                return ReferenceEquals(b, null);
            return a.Equals(b);
        }
        public static bool operator !=(BitVector a, BitVector b)
        {
            return !(a == b);
        }
        public static implicit operator BitVector(int value) { return new BitVector(32, value); }
        public static implicit operator BitVector(bool value) { return new BitVector(1, value); }
        public static explicit operator bool(BitVector v) { return !v._value.IsZero; }
        public static explicit operator byte(BitVector v) { return (byte)(v._value & byte.MaxValue); }
        public static explicit operator short(BitVector v) { return unchecked((short)(ushort)(v._value & ushort.MaxValue)); }
        public static explicit operator ushort(BitVector v) { return (ushort)(v._value & ushort.MaxValue); }
        public static explicit operator int(BitVector v) { return unchecked((int)(uint)(v._value & uint.MaxValue)); }
        public static explicit operator uint(BitVector v) { return (uint)(v._value & uint.MaxValue); }
        public static explicit operator long(BitVector v) { return unchecked((long)(ulong)(v._value & ulong.MaxValue)); }
        public static explicit operator ulong(BitVector v) { return (ulong)(v._value & ulong.MaxValue); }
        #endregion
    }
}
