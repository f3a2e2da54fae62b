/*
 * Writes every register of its functional group to the clock controller when executed. The
 * parameter is ignored, and CanExecute stays true from the base.
 */
using DortaTor.Memory;

namespace Clock.Components.Commands
{
    public class LoadGroupCommand : FunctionalGroupCommand
    {
        #region Properties

        public IClockController Controller { get; private set; }

        #endregion

        #region Constructors

        public LoadGroupCommand(IFunctionalGroup group, IClockController controller)
            : base(group)
        {
            this.Controller = controller;
        }

        #endregion

        #region Methods

        public override void Execute(object parameter)
        {
            Controller.WriteRegisters(GetGroupRegisters());
        }

        #endregion
    }
}
