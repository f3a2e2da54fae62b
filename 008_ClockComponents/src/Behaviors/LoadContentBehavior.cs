/*
 * Fills a ContentControl with a view built for a view model. Once ViewModel and ViewFactory are
 * both set and the behavior is attached, the factory's result becomes the control's Content, with
 * the view model as its DataContext. The build is retried on attach and on every property change,
 * so whichever value arrives last triggers it. If the factory throws an ArgumentException, its
 * message is shown as the content instead.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;


namespace Clock.Components.Behaviors
{
    public class LoadContentBehavior : Behavior<ContentControl>
    {
        public static DependencyProperty ViewModelProperty;
        public static DependencyProperty ViewFactoryProperty;

        static LoadContentBehavior()
        {
            ViewModelProperty = DependencyProperty.Register("ViewModel", typeof(object), typeof(LoadContentBehavior), new PropertyMetadata(null));
            ViewFactoryProperty = DependencyProperty.Register("ViewFactory", typeof(IViewFactory), typeof(LoadContentBehavior), new PropertyMetadata(null));
        }

        public object ViewModel
        {
            get { return GetValue(ViewModelProperty); }
            set { SetValue(ViewModelProperty, value); }
        }

        public IViewFactory ViewFactory
        {
            get { return GetValue(ViewFactoryProperty) as IViewFactory; }
            set { SetValue(ViewFactoryProperty, value); }
        }

        #region Non-Public Properties

        private bool _IsAssociatedObjectValid
        {
            get { return AssociatedObject != null; }
        }

        private bool _IsViewModelValid
        {
            get { return ViewModel != null; }
        }

        private bool _IsViewFactoryValid
        {
            get { return ViewFactory != null; }
        }

        #endregion

        #region Overrides/Events

        protected override void OnAttached()
        {
            _TrySetContent();
            base.OnAttached();
        }

        /// <summary>
        /// This runs for any dependency property change on the behavior, not only ViewModel or
        /// ViewFactory. Each change builds a fresh view that replaces the previous content.
        /// </summary>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            _TrySetContent();
            base.OnPropertyChanged(e);
        }

        #endregion

        #region Non-Public Methods

        private void _TrySetContent()
        {
            try
            {
                // All three must be present, and until then the call does nothing. This lets the
                // values arrive in any order.
                if (_IsViewModelValid && _IsViewFactoryValid && _IsAssociatedObjectValid)
                {
                    var control = ViewFactory.CreateView(ViewModel) as Control;
                    // Assigning the view model as DataContext here makes the view's bindings
                    // resolve against it, whatever the factory did with the value it was given.
                    control.DataContext = ViewModel;
                    AssociatedObject.Content = control;
                }
            }
            catch (ArgumentException exception)
            {
                AssociatedObject.Content = exception.Message;
            }
        }

        #endregion
    }
}
