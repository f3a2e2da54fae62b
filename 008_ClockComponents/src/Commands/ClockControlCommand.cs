/*
 * Base for commands that act on an IClockController. The public ICommand members ignore their
 * parameter and forward to protected parameterless Execute and CanExecute overloads, which
 * subclasses override. CanExecute returns true unless overridden, and subclasses call
 * RaiseCanExecuteChanged to make bound controls query it again.
 */
using System;
using System.Windows;
using System.Windows.Input;

using DortaTor.Common;
using DortaTor.Memory;

namespace Clock.Components.Commands
{
    public abstract class ClockControlCommand : ICommand
    {
        #region Properties

        public IClockController Controller { get; private set; }

        #endregion

        #region Constructors

        protected ClockControlCommand(IClockController controller)
        {
            Controller = controller;
        }

        #endregion

        #region Methods

        protected abstract void Execute();

        protected virtual bool CanExecute()
        {
            return true;
        }

        protected virtual void RaiseCanExecuteChanged()
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, new EventArgs());
            }
        }

        #endregion

        #region ICommand Members

        public bool CanExecute(object parameter)
        {
            return this.CanExecute();
        }

        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            this.Execute();
        }

        #endregion
    }
}
