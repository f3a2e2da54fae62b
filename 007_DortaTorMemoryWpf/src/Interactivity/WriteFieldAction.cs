using System.Windows;
using System.Windows.Interactivity;
using DortaTor.Memory.Wpf.Events;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Interactivity
{
    /// <summary>
    /// Writes a value to the associated bit field and requests that it be written.
    /// </summary>
    class WriteFieldAction : TriggerAction<FrameworkElement>
    {
        #region DataValue
        /// <summary>
        /// Identifies the <see cref="DataValue"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty DataValueProperty;

        /// <summary>
        /// Gets or sets the value written to the bit field.
        /// </summary>
        public object DataValue
        {
            // A dependency property lets the value be set with a binding in markup.
            get { return this.GetValue(DataValueProperty); }
            set { this.SetValue(DataValueProperty, value); }
        }
        #endregion DataValue

        /// <summary>
        /// Initializes the <see cref="WriteFieldAction"/> class.
        /// </summary>
        static WriteFieldAction()
        {
            // A null default means the action writes null to the field unless DataValue is set.
            DataValueProperty = DependencyProperty.Register("DataValue",
                                                            typeof(object),
                                                            typeof(WriteFieldAction),
                                                            new PropertyMetadata(null));
        }

        /// <summary>
        /// Invokes the action.
        /// </summary>
        /// <param name="parameter">The trigger parameter.</param>
        protected override void Invoke(object parameter)
        {
            // A null DataContext or one of another type makes the action do nothing.
            BitFieldViewModel bfvm = this.AssociatedObject.DataContext as BitFieldViewModel;
            if (bfvm != null)
            {
                // The value is stored first so that subscribers to the published request see the
                // new data.
                bfvm.Data = this.DataValue;
                bfvm.EventAggregator.GetEvent<WriteFieldRequestEvent>().Publish(bfvm);
            }
        }
    }
}
