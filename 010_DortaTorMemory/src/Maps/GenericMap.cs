namespace DortaTor.Memory.Maps
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Changes the items of a <see cref="GenericMap{T}"/> in place.
    /// </summary>
    public interface IMapModifier<T> where T : IMapComponent
    {
        void Modify(IList<T> mapItems);
    }

    /// <summary>
    /// A named list of map components, kept in document order.
    /// </summary>
    public class GenericMap<T> : IMapComponent where T : IMapComponent
    {
        private List<T> _mapItems;

        public GenericMap(string name, MapComponentDocumentation documentation, IEnumerable<T> mapItems)
        {
            Name = name;
            Documentation = documentation;
            _mapItems = mapItems.ToList();
        }

        public string Name { get; private set; }

        public MapComponentDocumentation Documentation { get; private set; }

        public IEnumerable<T> MapItems
        {
            get { return _mapItems; }
        }

        public IEnumerable<IMapComponent> Components
        {
            get { return _mapItems.Cast<IMapComponent>(); }
        }

        public void ModifyMap(IMapModifier<T> modifier)
        {
            modifier.Modify(_mapItems);
        }
    }
}
