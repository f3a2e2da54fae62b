namespace DortaTor.Memory.Maps
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Removes from a bit-field map every field that matches the predicate. Registers keep their
    /// slices of removed fields.
    /// </summary>
    public class BitFieldRemover : IMapModifier<BitField>
    {
        private Predicate<BitField> _match;

        public BitFieldRemover(Predicate<BitField> match)
        {
            _match = match;
        }

        public void Modify(IList<BitField> mapItems)
        {
            for (int i = mapItems.Count - 1; i >= 0; i--)
            {
                if (_match(mapItems[i]))
                {
                    mapItems.RemoveAt(i);
                }
            }
        }
    }
}
