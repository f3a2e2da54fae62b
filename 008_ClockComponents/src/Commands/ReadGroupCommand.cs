/*
 * Reads every register of its functional group from the clock controller when executed. The
 * parameter is ignored, and CanExecute stays true from the base.
 */
using DortaTor.Memory;

namespace Clock.Components.Commands
{
    public class ReadGroupCommand : FunctionalGroupCommand
    {
        #region Properties

        public IClockController Controller { get; private set; }

        #endregion

        #region Constructors

        public ReadGroupCommand(IFunctionalGroup group, IClockController controller)
            : base(group)
        {
            Controller = controller;
        }

        #endregion

        #region Methods

        public override void Execute(object parameter)
        {
            Controller.ReadRegisters(GetGroupRegisters());
        }

        #endregion
    }
}
