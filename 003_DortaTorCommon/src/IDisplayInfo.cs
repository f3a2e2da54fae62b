namespace DortaTor.Common
{
    /// <summary>
    /// Provides the name and description shown for an object.
    /// </summary>
    public interface IDisplayInfo
    {
        /// <summary>Gets the name.</summary>
        string Name { get; }
        /// <summary>Gets the description.</summary>
        string Description { get; }
    }
}
