/*
 * Builds a view object for a given data context.
 */
namespace Clock.Components
{
    public interface IViewFactory
    {
        object CreateView(object dataContext);
    }
}
