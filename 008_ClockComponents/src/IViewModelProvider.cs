/*
 * Decides whether a view model may be shown for a context, supplies it, and is told when its view
 * closes.
 */
using System;

namespace Clock.Components
{
    public interface IViewModelProvider
    {
        event EventHandler CanShowViewModelChanged;

        bool CanShowViewModel(object contextParameter);

        object GetViewModel(object contextParameter);

        void NotifyClosed(object viewModel);
    }
}
