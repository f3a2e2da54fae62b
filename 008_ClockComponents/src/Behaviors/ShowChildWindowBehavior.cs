/*
 * Opens a modeless child window when the attached button is clicked, and tracks one child window
 * at a time. A click asks the IViewModelProvider whether a view model may be shown for
 * ContextParameter. If a child window is already tracked, it is restored and focused; otherwise a
 * window of WindowType is created with the provider's view model as DataContext. The child is
 * closed when the owner window closes or when the provider reports the view model can no longer be
 * shown. On close, the provider is notified and ChildWindow is cleared.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Interactivity;

using Microsoft.Practices.Prism;
using Microsoft.Practices.Prism.Regions;

using Clock.Components;
using Clock.Components.ViewModels;
using Application = System.Windows.Application;

namespace Clock.Components.Behaviors
{
    public class ShowChildWindowBehavior : Behavior<ButtonBase>
    {
      
        #region Static Fields

        public static DependencyProperty WindowTypeProperty;
        public static DependencyProperty ViewModelProviderProperty;

        /// <summary>
        /// Provides a context for the <see cref="ViewModelProvider"/>.
        /// </summary>
        public static DependencyProperty ContextParameterProperty;

        /// <summary>
        /// Style applied to each window this behavior creates.
        /// </summary>
        public static DependencyProperty WindowStyleProperty;

        #endregion

        #region Constructors

        static ShowChildWindowBehavior()
        {
            // WindowType defaults to plain Window, and whatever type is given is created by
            // _ShowWindow through Activator.
            WindowTypeProperty = DependencyProperty.Register("WindowType", typeof(Type), typeof(ShowChildWindowBehavior), new PropertyMetadata(typeof(Window)));
            // The change callback moves the CanShowViewModelChanged subscription from the old
            // provider to the new one.
            ViewModelProviderProperty = DependencyProperty.Register("ViewModelProvider", typeof(IViewModelProvider), typeof(ShowChildWindowBehavior), new PropertyMetadata(null, _ViewModelProviderChanged));
            ContextParameterProperty = DependencyProperty.Register("ContextParameter", typeof(object), typeof(ShowChildWindowBehavior), new PropertyMetadata(null));
            WindowStyleProperty = DependencyProperty.Register("WindowStyle", typeof(Style), typeof(ShowChildWindowBehavior), new PropertyMetadata(null));
        }

        #endregion

        #region Properties

        public Type WindowType
        {
            get { return (Type)GetValue(WindowTypeProperty); }
            set { SetValue(WindowTypeProperty, value); }
        }

        public IViewModelProvider ViewModelProvider
        {
            get { return GetValue(ViewModelProviderProperty) as IViewModelProvider; }
            set { SetValue(ViewModelProviderProperty, value); }
        }

        public object ContextParameter
        {
            get { return GetValue(ContextParameterProperty); }
            set { SetValue(ContextParameterProperty, value); }
        }

        public Style WindowStyle
        {
            get { return (Style)GetValue(WindowStyleProperty); }
            set { SetValue(WindowStyleProperty, value); }
        }

        /// <summary>
        /// Gets the window that is attached to the button of this behavior.
        /// </summary>
        public Window OwnerWindow { get; private set; }

        /// <summary>
        /// Gets the instance of the dialog box being displayed.
        /// </summary>
        /// <remarks>
        /// This will only exist when the dialog box is actually displayed.
        /// </remarks>
        public Window ChildWindow { get; set; }

        private bool _IsDialogTypeValid
        {
            get
            {
                return (WindowType != null);
            }
        }

        public bool _IsViewModelProviderValid
        {
            get { return ViewModelProvider != null; }
        }

        private bool _ChildWindowExists
        {
            get { return ChildWindow != null; }
        }

        #endregion

        #region Overrides

        protected override void OnAttached()
        {
            // The owner window is looked up once, at attach time, and its Closing event is used to
            // close the child along with it.
            OwnerWindow = Window.GetWindow(base.AssociatedObject);

            OwnerWindow.Closing += _OwnerWindow_Closing;
            this.AssociatedObject.Click += _AssociatedObject_Click;

            base.OnAttached();
        }

        protected override void OnDetaching()
        {
            this.AssociatedObject.Click -= _AssociatedObject_Click;
            base.OnDetaching();
        }

        #endregion

        #region Non-Static Methods

        private void _AssociatedObject_Click(object sender, RoutedEventArgs e)
        {
            _TryShowWindow();
        }

        private void _TryShowWindow()
        {
            // All three conditions must hold; otherwise the click does nothing.
            if (_IsDialogTypeValid && _IsViewModelProviderValid && ViewModelProvider.CanShowViewModel(ContextParameter))
            {
                if (_ChildWindowExists)
                {
                    _FocusWindow();
                }
                else
                {
                    object viewModel = ViewModelProvider.GetViewModel(ContextParameter);
                    _ShowWindow(viewModel);
                }
            }
        }

        private void _FocusWindow()
        {
            // A minimized window is restored first, so focusing it actually makes it visible.
            if (this.ChildWindow.WindowState == WindowState.Minimized)
            {
                this.ChildWindow.WindowState = WindowState.Normal;
            }

            ChildWindow.BringIntoView();
            ChildWindow.Focus();
        }

        private void _ShowWindow(object viewModel)
        {
            bool windowAlreadyOpen = false;
            // The view model is cast to FunctionalDialogViewModel, and its Title is used to find
            // an already open window.
            string viewModelTitle = ((FunctionalDialogViewModel)viewModel).Title;

            // An open application window with the same title is adopted instead of creating a new
            // one. If another behavior already opened a window with that title, this click focuses
            // that window, and this behavior tracks it until it closes.
            foreach (Window window in Application.Current.Windows)
            {
                if (window.Title == viewModelTitle)
                {
                    windowAlreadyOpen = true;
                    ChildWindow = window;
                    ChildWindow.Closed += _ChildWindow_Closed;
                    break;
                }
            }
            if (windowAlreadyOpen)
            {
                _FocusWindow();
            }
            else
            {
                // Because the window is created through Activator, WindowType needs a public
                // parameterless constructor.
                ChildWindow = Activator.CreateInstance(WindowType) as Window;

                ChildWindow.DataContext = viewModel;
                ChildWindow.Closed += _ChildWindow_Closed;
                ChildWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                // A null WindowStyle keeps the window's own style.
                ChildWindow.Style = WindowStyle ?? ChildWindow.Style;

                // Show is modeless, so the click returns at once and the owner window stays
                // usable.
                ChildWindow.Show();
            }
        }

        private void _ChildWindow_Closed(object sender, EventArgs e)
        {
            // The handler is removed from the closed window. ChildWindow is cleared last, so the
            // next click creates or adopts a new window.
            ChildWindow.Closed -= _ChildWindow_Closed;

            if (_IsViewModelProviderValid)
            {
                // The provider gets back the view model that was the window's DataContext.
                ViewModelProvider.NotifyClosed(ChildWindow.DataContext);
            }

            ChildWindow = null;
        }

        private void _OwnerWindow_Closing(object sender, CancelEventArgs e)
        {
            // Closing the child here runs _ChildWindow_Closed, which notifies the provider before
            // the owner goes away.
            if (_ChildWindowExists)
            {
                this.ChildWindow.Close();
            }
        }

        private void _ViewModelProvider_CanShowViewModelChanged(object sender, EventArgs e)
        {
            // Closes an open child once the provider no longer allows its view model for the
            // current ContextParameter.
            if (_ChildWindowExists && _IsViewModelProviderValid && !ViewModelProvider.CanShowViewModel(ContextParameter))
            {
                this.ChildWindow.Close();
            }
        }

        private void _AddViewModelProviderHandlers(IViewModelProvider viewModelProvider)
        {
            viewModelProvider.CanShowViewModelChanged += _ViewModelProvider_CanShowViewModelChanged;
        }

        private void _RemoveViewModelProviderHandlers(IViewModelProvider viewModelProvider)
        {
            viewModelProvider.CanShowViewModelChanged -= _ViewModelProvider_CanShowViewModelChanged;
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// Old handlers are detached before new ones are attached, so a replaced provider can no
        /// longer close this behavior's window.
        /// </summary>
        private static void _ViewModelProviderChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ShowChildWindowBehavior behavior = d as ShowChildWindowBehavior;
            IViewModelProvider oldProvider = e.OldValue as IViewModelProvider;
            IViewModelProvider newProvider = e.NewValue as IViewModelProvider;

            if (oldProvider != null)
            {
                behavior._RemoveViewModelProviderHandlers(oldProvider);
            }

            if (newProvider != null)
            {
                behavior._AddViewModelProviderHandlers(newProvider);
            }
        }

        #endregion
    }
}
