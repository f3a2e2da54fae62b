/*
 * Base for commands that act on every register of an IFunctionalGroup. GetGroupRegisters wraps the
 * group in a new enumerable on each call, and subclasses pass that to the controller in Execute.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;

using DortaTor.Memory;
using DortaTor.Memory.Enumerables;
using DortaTor.Common;

namespace Clock.Components.Commands
{
    public abstract class FunctionalGroupCommand : ICommand
    {
        #region Properties

        public IFunctionalGroup Group { get; private set; }

        #endregion

        #region Constructors

        protected FunctionalGroupCommand(IFunctionalGroup group)
        {
            this.Group = group;
        }

        #endregion

        #region Methods

        public abstract void Execute(object parameter);

        protected IEnumerable<IRegister> GetGroupRegisters()
        {
            return new MapComponentContextEnumerable<Register>(Group);
        }

        #endregion

        #region ICommand Members

        public virtual bool CanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Subscriptions are forwarded to CommandManager.RequerySuggested, so WPF re-evaluates
        /// CanExecute on its own requery triggers rather than on a change the command raises.
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        #endregion
    }
}
