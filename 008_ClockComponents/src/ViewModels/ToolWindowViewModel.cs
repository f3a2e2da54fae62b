using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

using DortaTor.Common;
using Microsoft.Practices.Prism.Commands;
using Microsoft.Practices.Prism.ViewModel;

namespace Clock.Components.ViewModels
{
    /// <summary>
    /// Base for tool window view models with Apply and Cancel commands and a dirty flag that any
    /// property change raises.
    /// </summary>
    public abstract class ToolWindowViewModel : NotificationObject, IDisplayInfo
    {
        #region Fields

        private DelegateCommand _applyCommand;
        private DelegateCommand _cancelCommand;

        private bool _hasPropertyChanged;

        private bool _isOkayEnabled = true;

        #endregion

        #region Constructors

        protected ToolWindowViewModel(string name, string description)
        {
            this.Name = name;
            this.Description = description;

            this.ShowApply = true;
            this.ShowCancel = true;
        }

        #endregion

        /// <summary>
        /// Invoked when the ViewModel's values are going to be validated.
        /// </summary>
        public event CancelEventHandler ValidatingProperties;

        /// <summary>
        /// Invoked when the ViewModel's values have been validated.
        /// </summary>
        public event EventHandler ValidatedProperties;

        /// <summary>
        /// Invoked when the ViewModel's values have been reset to their original values.
        /// </summary>
        public event EventHandler CancelledProperties;

        #region Properties

        public ICommand ApplyCommand
        {
            get
            {
                if (_applyCommand == null)
                {
                    // The command is created on first use and then reused, so bindings always see
                    // the same instance.
                    _applyCommand = new DelegateCommand(delegate { ValidateProperties(); });
                }

                return _applyCommand;
            }
        }

        public ICommand CancelCommand
        {
            get
            {
                if (_cancelCommand == null)
                {
                    _cancelCommand = new DelegateCommand(delegate { CancelProperties(); });
                }

                return _cancelCommand;
            }
        }

        /// <summary>
        /// If true, the user will be able to click an "Apply" button to invoke the ValidateProperties method.
        /// </summary>
        protected bool ShowApply { get; set; }

        public Visibility ApplyVisibility
        {
            get
            {
                if (!this.ShowApply)
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// If true, the user will be able to click a "Cancel" button to invoke the CancelProperties method.
        /// </summary>
        protected bool ShowCancel { get; set; }

        public Visibility CancelVisibility
        {
            get
            {
                if (!this.ShowCancel)
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        public bool IsOkayEnabled
        {
            get { return _isOkayEnabled; }

            set
            {
                if (_isOkayEnabled != value)
                {
                    _isOkayEnabled = value;
                    this.RaisePropertyChanged("IsOkayEnabled");
                }
            }
        }

        /// <summary>
        /// Gets a Boolean indicating if a property of this ViewModel has changed since validation or cancellation.
        /// </summary>
        /// <remarks>
        /// If a dependent class contains views of multiple ViewModels, this property can be used to notify the user of an
        /// non-validated change on the screen.
        /// </remarks>
        public bool HasPropertyChanged
        {
            get { return _hasPropertyChanged; }
            private set
            {
                _hasPropertyChanged = value;
                this.RaisePropertyChanged("HasPropertyChanged");
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Any property change marks the view model as changed; HasPropertyChanged itself is
        /// excluded, since setting it goes through this method and would otherwise recurse without
        /// end.
        /// </summary>
        protected override void RaisePropertyChanged(string propertyName)
        {
            base.RaisePropertyChanged(propertyName);

            if (!propertyName.Equals("HasPropertyChanged"))
            {
                this.HasPropertyChanged = true;
            }
        }

        /// <summary>
        /// Raises a ValidatingProperties event, and if not cancelled, invokes the ValidatedProperties event.
        /// If the validation is successful, the HasPropertyChanged property will be set to false.
        /// </summary>
        public bool ValidateProperties()
        {
            CancelEventArgs validatingEventArgs = new CancelEventArgs();
            OnValidatingProperties(validatingEventArgs);

            // If any ValidatingProperties handler sets Cancel, ValidatedProperties is not raised
            // and HasPropertyChanged keeps its value.
            bool result = !validatingEventArgs.Cancel;

            if (!validatingEventArgs.Cancel)
            {
                OnValidatedProperties(validatingEventArgs);
                this.HasPropertyChanged = false;
            }

            return result;
        }

        /// <summary>
        /// Raises a CancelledProperties event.
        /// Like the validation method, the HasPropertyChanged property will be set to false.
        /// </summary>
        public void CancelProperties()
        {
            // Cancel always clears the changed flag, whether or not handlers restored the values.
            OnCancelledProperties(new EventArgs());
            this.HasPropertyChanged = false;
        }

        protected virtual void OnCancelledProperties(EventArgs e)
        {
            if (CancelledProperties != null)
            {
                CancelledProperties(this, e);
            }
        }

        protected virtual void OnValidatingProperties(CancelEventArgs e)
        {
            if (ValidatingProperties != null)
            {
                ValidatingProperties(this, e);
            }
        }

        protected virtual void OnValidatedProperties(EventArgs e)
        {
            if (ValidatedProperties != null)
            {
                ValidatedProperties(this, e);
            }
        }

        #endregion

        #region IDisplayInfo Members

        public string Name { get; private set; }

        public string Description { get; private set; }

        #endregion
    }
}
