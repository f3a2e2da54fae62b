/*
 * Connects a clock view model to a peripheral manager and a command controller, and keeps the
 * clock's hardware handlers in line with the selected peripheral's connection state. Both
 * constructors call one initializer. It loads the peripheral configuration from an XML file next
 * to the subclass's assembly, subscribes to selection and connection events, refreshes and
 * validates, then registers two commands and starts the command controller. Each time the selected
 * hardware or its connection state changes, the clock gets handlers from that hardware's factory
 * if it is connected, or loses them otherwise. The tool window shows the same peripheral view
 * model as a modal dialog.
 */
using Clock.Components.ViewModels;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;

namespace Clock.Components
{
    /// <summary>
    /// Provides the basic components required for clock control applications.
    /// </summary>
    public abstract class ClockComponentManager
    {
        /// <summary>
        /// Provides the basic components required for clock control applications.
        /// </summary>
        protected ClockComponentManager(ClockViewModel clockViewModel, IEnumerable<string> compatPeripheralNames)
        {
            _initialize(clockViewModel, compatPeripheralNames);
        }

        /// <summary>
        /// Provides the basic components required for clock control applications.
        /// </summary>
        protected ClockComponentManager(ClockViewModel clockViewModel)
        {
            // This overload passes an empty list, so no compatible peripheral names are supplied.
            var compatPeripheralNames = new List<string>();
            _initialize(clockViewModel, compatPeripheralNames);
        }

        private void _initialize(ClockViewModel clockViewModel, IEnumerable<string> compatPeripheralNames)
        {
            // GetType() returns the runtime subclass, so the XML file is looked up in the folder
            // of the assembly that defines the derived manager, which may not be this class's
            // assembly.
            var pm = new DortaTor.Hardware.Peripheral.PeripheralManager(Path.Combine(
                Path.GetDirectoryName(Assembly.GetAssembly(GetType()).Location), "PeripheralManager.xml"));

            // ClockViewModel must be assigned before the event subscriptions and Refresh below,
            // because events raised during Refresh reach _AdjustHandlers, which uses it.
            ClockViewModel = clockViewModel;
            PeripheralManagerViewModel = new PeripheralManagerViewModel(pm, compatPeripheralNames);
            PeripheralManagerViewModel.SelectedHardwareChanged += _PeripheralManagerViewModel_SelectedHardwareChanged;
            PeripheralManagerViewModel.IsSelectedHardwareConnectedChanged += _PeripheralManagerViewModel_IsSelectedHardwareConnectedChanged;
            // Refresh runs after the subscriptions, so any selection or connection change it
            // raises already attaches or removes the clock's handlers.
            PeripheralManagerViewModel.Refresh();
            PeripheralManagerViewModel.ValidateProperties();

            // Both commands are added before Start is called on the controller.
            CommandController = new Commands.CommandController();
            CommandController.AddCommand(PeripheralManagerViewModel.RefreshConnectedStatusCommand);
            CommandController.AddCommand(ClockViewModel.RegisterMap.ReadStatusRegistersCommand);
            CommandController.Start();
        }

        public ClockViewModel ClockViewModel { get; private set; }

        public PeripheralManagerViewModel PeripheralManagerViewModel { get; private set; }

        public Commands.CommandController CommandController { get; private set; }

        public void ShowPeripheralManagerWindow()
        {
            // setup tool window
            var toolWindow = new Windows.ToolWindow();
            toolWindow.Owner = Application.Current.MainWindow;
            toolWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;

            // refresh peripheral manager
            var peripheralManagerViewModel = PeripheralManagerViewModel;
            peripheralManagerViewModel.AssertSelectedHardware();
            peripheralManagerViewModel.Refresh();

            // show tool window
            toolWindow.DataContext = peripheralManagerViewModel;
            // ShowDialog blocks until the window closes, and only then is the owner cleared,
            // detaching the window from the main window.
            toolWindow.ShowDialog();
            toolWindow.Owner = null;
        }

        private void _PeripheralManagerViewModel_SelectedHardwareChanged(object sender, System.EventArgs e)
        {
            _AdjustHandlers();
        }

        private void _PeripheralManagerViewModel_IsSelectedHardwareConnectedChanged(object sender, System.EventArgs e)
        {
            _AdjustHandlers();
        }

        /// <summary>
        /// Both change events end up here, so the handler state depends only on the current
        /// connection flag, not on which event fired.
        /// </summary>
        private void _AdjustHandlers()
        {
            // adjust handlers
            if (PeripheralManagerViewModel.IsSelectedHardwareConnected)
            {
                // SelectedHardware is dereferenced only when the selection reports itself
                // connected.
                ClockViewModel.AttachHandlers(PeripheralManagerViewModel.SelectedHardware.HandlerFactory);
            }
            else
            {
                ClockViewModel.RemoveHandlers();
            }
        }
    }
}
