/*
 * A composite bit field whose only addition is a constructor passing its arguments to the base.
 */
namespace DortaTor.Common.BitFields
{
    public class BitGroup : CompositeBitField
    {
        public BitGroup(string name, string description, int length)
            : base(name, description, length)
        {
        }

    }
}
