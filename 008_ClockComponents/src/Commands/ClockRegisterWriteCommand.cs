/*
 * Writes a fixed set of registers, given at construction, to the controller each time it executes.
 * It keeps the base CanExecute, so it can always execute.
 */
using System.Collections.Generic;

using DortaTor.Common;

namespace Clock.Components.Commands
{
    public class ClockRegisterWriteCommand : ClockControlCommand
    {
        #region Properties

        public IEnumerable<IRegister> Registers { get; private set; }

        #endregion

        #region Constructors

        public ClockRegisterWriteCommand(IClockController controller, IEnumerable<IRegister> registers)
            : base(controller)
        {
            Registers = registers;
        }

        #endregion

        #region Methods

        protected override void Execute()
        {
            Controller.WriteRegisters(Registers);
        }

        #endregion
    }
}
