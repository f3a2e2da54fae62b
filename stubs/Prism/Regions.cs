// Stand-in for Prism (Microsoft.Practices.Prism.Regions), which no registry here serves. The repository
// only names this namespace in a using directive; C# needs a type in it for that to compile.
namespace Microsoft.Practices.Prism.Regions
{
    /// <summary>Placeholder so the namespace exists; nothing in the repository uses it.</summary>
    public interface IRegionManager
    {
    }
}
