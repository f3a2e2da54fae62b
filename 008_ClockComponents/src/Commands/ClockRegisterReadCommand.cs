/*
 * Wraps a register read on a clock controller as a command: executing it asks the controller to
 * read the given registers, and it can run only while the controller reports reading as enabled.
 * The constructor subscribes to the controller's read-enabled change event, and Dispose detaches
 * that handler.
 */
using DortaTor.Common;
using System.Collections.Generic;
using System;

namespace Clock.Components.Commands
{
    public class ClockRegisterReadCommand : ClockControlCommand, IDisposable
    {
        private bool _disposed;

        #region Constructors
        public ClockRegisterReadCommand(IClockController controller, IEnumerable<IRegister> registers) : base(controller)
        {
            Registers = registers;
            _disposed = false;
            // With a null controller no handler is attached.
            if (controller != null)
            {
                controller.IsReadEnabledChanged += new EventHandler(_Controller_IsReadEnabledChanged);
            }
        }
        #endregion

        #region Properties
        public IEnumerable<IRegister> Registers { get; private set; }
        #endregion

        #region Functions
        protected override void Execute()
        {
            Controller.ReadRegisters(Registers);
        }

        protected override bool CanExecute()
        {
            return Controller.IsReadEnabled;
        }

        private void _Controller_IsReadEnabledChanged(object sender, EventArgs e)
        {
            // Passes the controller's change on so listeners query CanExecute again.
            this.RaiseCanExecuteChanged();
        }

        protected virtual void Dispose(bool disposing)
        {
            // The _disposed flag means repeated Dispose calls unsubscribe only once.
            if (disposing && !_disposed)
            {
                // A fresh delegate still removes the handler, because delegate equality compares
                // target and method, so it matches the one added in the constructor.
                this.Controller.IsReadEnabledChanged -= new EventHandler(_Controller_IsReadEnabledChanged);
                _disposed = true;
            }
        }
        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
