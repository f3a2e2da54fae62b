using System;

namespace DortaTor.Common
{
    /// <summary>
    /// Marks a resource that lives outside the object that provides it.
    /// </summary>
    public interface IExternalResource
    {
    }

    /// <summary>
    /// Provides external resources by type.
    /// </summary>
    public interface IExternalResourceProvider
    {
        /// <summary>Gets the resource of the given type, or null when there is none.</summary>
        IExternalResource GetExternalResource(Type resourceType);
    }
}
