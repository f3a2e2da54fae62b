namespace DortaTor.Common.Net
{
    /// <summary>
    /// Represents a resource found on the web.
    /// </summary>
    public class WebResource : IExternalResource
    {
    }
}
