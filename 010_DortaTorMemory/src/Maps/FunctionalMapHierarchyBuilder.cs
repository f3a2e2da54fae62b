namespace DortaTor.Memory.Maps
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Links each <see cref="FunctionalGroupHandler"/>'s sub-group names to the groups of the same
    /// map and puts the linked <see cref="FunctionalGroup"/> in the handler's place, so every
    /// group, nested or not, stays in the map. Names that no group has are skipped; where names
    /// repeat, the first group wins.
    /// </summary>
    public class FunctionalMapHierarchyBuilder : IMapModifier<IFunctionalGroup>
    {
        public void Modify(IList<IFunctionalGroup> mapItems)
        {
            Dictionary<string, FunctionalGroupHandler> handlers = new Dictionary<string, FunctionalGroupHandler>();
            foreach (FunctionalGroupHandler handler in mapItems.OfType<FunctionalGroupHandler>())
            {
                if (handler.Name != null && !handlers.ContainsKey(handler.Name))
                {
                    handlers.Add(handler.Name, handler);
                }
            }

            for (int i = 0; i < mapItems.Count; i++)
            {
                FunctionalGroupHandler handler = mapItems[i] as FunctionalGroupHandler;
                if (handler != null)
                {
                    handler.Group.Groups = handler.SubGroupNames
                        .Where(name => name != null && handlers.ContainsKey(name))
                        .Select(name => (IFunctionalGroup)handlers[name].Group)
                        .ToList();
                    mapItems[i] = handler.Group;
                }
            }
        }
    }
}
