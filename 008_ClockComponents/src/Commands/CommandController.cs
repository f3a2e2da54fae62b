/*
 * Runs a list of commands repeatedly on a DispatcherTimer. On each tick it executes, in insertion
 * order, every registered command whose CanExecute(null) is true. The list is guarded by a lock so
 * commands can be added or removed while the timer runs, and both Commands and the tick work on
 * array copies. Start, Stop and IsEnabled control the timer, and ExecutionInterval sets its period
 * in milliseconds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace Clock.Components.Commands
{
    public class CommandController
    {
        #region Fields

        private DispatcherTimer _timer;

        private List<ICommand> _commands;

        #endregion

        #region Constructors

        public CommandController()
        {
            _commands = new List<ICommand>();
            // The default period is one second, and ticks run on the dispatcher of the thread that
            // creates the controller.
            _timer = new DispatcherTimer(
                new TimeSpan(0, 0, 0, 1, 0),
            DispatcherPriority.Normal,
            _Timer_Tick,
            Dispatcher.CurrentDispatcher);
        }

        #endregion

        #region Properties

        public IEnumerable<ICommand> Commands
        {
            get
            {
                IEnumerable<ICommand> commands;
                lock (_commands)
                {
                    commands = _commands.ToArray();
                }

                return commands;
            }
        }

        public bool IsEnabled
        {
            get
            {
                return _timer.IsEnabled;
            }
            set
            {
                _timer.IsEnabled = value;
            }
        }

        public int ExecutionInterval
        {
            get
            {
                // The period is rounded to whole milliseconds, with halves rounded away from zero,
                // so an interval of 2.5 ms reads back as 3.
                return (int)Math.Round(_timer.Interval.TotalMilliseconds, MidpointRounding.AwayFromZero);
            }
            set
            {
                _timer.Interval = TimeSpan.FromMilliseconds(value);
            }
        }

        #endregion

        #region Methods

        public void AddCommand(ICommand command)
        {
            lock (_commands)
            {
                _commands.Add(command);
            }
        }

        public void RemoveCommand(ICommand command)
        {
            lock (_commands)
            {
                _commands.Remove(command);
            }
        }

        public void Start()
        {
            _timer.Start();
        }

        public void Stop()
        {
            _timer.Stop();
        }

        #region Non-Public Methods

        private void _Timer_Tick(object sender, EventArgs e)
        {
            _ExecuteCommands();
        }

        private void _ExecuteCommands()
        {
            lock (_commands)
            {
                // Iterating a copy keeps the loop valid if a command adds or removes commands
                // during Execute. The lock is reentrant on the same thread, so such a call does
                // not block.
                foreach (ICommand command in _commands.ToArray())
                {
                    if (command.CanExecute(null))
                    {
                        command.Execute(null);
                    }
                }
            }
        }

        #endregion

        #endregion
    }
}
