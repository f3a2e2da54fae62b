/*
 * Holds a chip's bit-field, register and functional-group maps side by side under one name and
 * documentation. It only stores the maps it is given and does not link, copy or check them.
 */
namespace DortaTor.Memory.Maps
{
    using System;

    /// <summary>
    /// A chip's memory map: its bit fields, registers and functional groups.
    /// </summary>
    public class MemoryMap
    {
        /// <summary>
        /// Each argument is kept as given, so a null map stays null and later changes to a passed
        /// map show here.
        /// </summary>
        public MemoryMap(string name, MapComponentDocumentation documentation, GenericMap<BitField> bitFieldMap,
                         GenericMap<Register> registerMap, GenericMap<IFunctionalGroup> functionalGroupMap)
        {
            Name = name;
            Documentation = documentation;
            BitFieldMap = bitFieldMap;
            RegisterMap = registerMap;
            FunctionalGroupMap = functionalGroupMap;
        }

        public string Name { get; private set; }

        public MapComponentDocumentation Documentation { get; private set; }

        public GenericMap<BitField> BitFieldMap { get; private set; }

        public GenericMap<Register> RegisterMap { get; private set; }

        public GenericMap<IFunctionalGroup> FunctionalGroupMap { get; private set; }
    }
}
