namespace DortaTor.Memory
{
    using System;

    /// <summary>
    /// The texts that describe a map component.
    /// </summary>
    public class MapComponentDocumentation
    {
        public MapComponentDocumentation(string displayName, string shortDescription, string description, string notes)
        {
            DisplayName = displayName;
            ExternalDescription = description;
        }

        public string DisplayName { get; private set; }

        /// <summary>
        /// The description shown to users (the third constructor argument).
        /// </summary>
        public string ExternalDescription { get; private set; }
    }
}
