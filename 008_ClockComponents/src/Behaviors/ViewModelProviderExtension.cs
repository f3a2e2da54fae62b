using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Markup;

namespace Clock.Components.Behaviors
{
    /// <summary>
    /// Markup extension giving ShowChildWindowBehavior a view model provider in XAML. The real
    /// provider is the main window's DataContext (the ClockViewModel); it is looked up when a view
    /// model is first asked for, since the DataContext is set after the XAML has loaded.
    /// </summary>
    [MarkupExtensionReturnType(typeof(IViewModelProvider))]
    public class ViewModelProviderExtension : MarkupExtension
    {
        /// <summary>
        /// When true, every request creates a new view model; otherwise the view model of a
        /// context is reused until its window closes.
        /// </summary>
        public bool AlwaysCreate { get; set; }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return new _MainWindowViewModelProvider(AlwaysCreate);
        }

        private class _MainWindowViewModelProvider : IViewModelProvider
        {
            private bool _alwaysCreate;
            private IViewModelProvider _provider;
            private Dictionary<object, object> _viewModels = new Dictionary<object, object>();

            public _MainWindowViewModelProvider(bool alwaysCreate)
            {
                _alwaysCreate = alwaysCreate;
            }

            public event EventHandler CanShowViewModelChanged;

            private IViewModelProvider _Provider
            {
                get
                {
                    if (_provider == null && Application.Current.MainWindow != null)
                    {
                        _provider = Application.Current.MainWindow.DataContext as IViewModelProvider;
                        if (_provider != null)
                        {
                            _provider.CanShowViewModelChanged += delegate { CanShowViewModelChanged?.Invoke(this, EventArgs.Empty); };
                        }
                    }
                    return _provider;
                }
            }

            public bool CanShowViewModel(object contextParameter)
            {
                return _Provider != null && _Provider.CanShowViewModel(contextParameter);
            }

            public object GetViewModel(object contextParameter)
            {
                if (_alwaysCreate || !_viewModels.ContainsKey(contextParameter))
                {
                    _viewModels[contextParameter] = _Provider.GetViewModel(contextParameter);
                }
                return _viewModels[contextParameter];
            }

            public void NotifyClosed(object viewModel)
            {
                foreach (var pair in _viewModels)
                {
                    if (pair.Value == viewModel)
                    {
                        _viewModels.Remove(pair.Key);
                        break;
                    }
                }
                _Provider.NotifyClosed(viewModel);
            }
        }
    }
}
