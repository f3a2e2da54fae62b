namespace DortaTor.Memory.Enumerables
{
    using System;
    using System.Collections;
    using System.Collections.Generic;

    /// <summary>
    /// The distinct T components tied to a component, found breadth first through Components: a
    /// field's registers, a register's fields, the registers of all fields of a group and its
    /// sub-groups. A T item found is not searched further. The items are gathered when the
    /// enumerable is constructed.
    /// </summary>
    public class MapComponentContextEnumerable<T> : IEnumerable<T> where T : IMapComponent
    {
        private List<T> _items;

        public MapComponentContextEnumerable(IMapComponent component)
        {
            _items = new List<T>();
            HashSet<IMapComponent> seen = new HashSet<IMapComponent>();
            Queue<IMapComponent> queue = new Queue<IMapComponent>();
            seen.Add(component);
            queue.Enqueue(component);
            while (queue.Count > 0)
            {
                foreach (IMapComponent related in queue.Dequeue().Components)
                {
                    if (seen.Add(related))
                    {
                        if (related is T)
                        {
                            _items.Add((T)related);
                        }
                        else
                        {
                            queue.Enqueue(related);
                        }
                    }
                }
            }
        }

        public IEnumerator<T> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
