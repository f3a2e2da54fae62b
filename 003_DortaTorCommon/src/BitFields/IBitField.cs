using DortaTor.Common.DataFields;

namespace DortaTor.Common.BitFields
{
    /// <summary>
    /// Represents a data field of bits.
    /// </summary>
    public interface IBitField : IDataField<BitVector>
    {
        /// <summary>Gets the number of bits.</summary>
        int Length { get; }
    }
}
