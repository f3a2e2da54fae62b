using Microsoft.Practices.Prism.Events;

using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Events
{
    /// <summary>
    /// An <see cref="EventBase"/> implementation that is used to request that a <see cref="BitFieldViewModel"/>
    /// should have its underlying hardware field value updated.
    /// </summary>
    public class WriteFieldRequestEvent : CompositePresentationEvent<BitFieldViewModel>
    {
        #region Constructors

        /// <summary>
        /// Initializes a new <see cref="WriteFieldRequestEvent"/>.
        /// </summary>
        public WriteFieldRequestEvent()
        {
        }

        #endregion
    }
}
