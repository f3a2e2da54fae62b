/*
 * Drives a clock device's registers through a register controller, with optional I/O update
 * pulses, reset and sync pin toggles, and forwarding of port changes to a port controller.
 * Single-register and bit-field reads and writes all pass through ReadRegisters and
 * WriteRegisters. These take a shared lock, raise an event per register and, when automatic update
 * is on, pulse the I/O update field before reading and after writing. Reads do nothing unless
 * IsReadEnabled is set. RegisterController has no default value, so it must be assigned before any
 * read, write or update pulse.
 */
using System.Collections.Generic;
using System.Linq;
using DortaTor.Common.DataFields;
using DortaTor.Hardware.Ports;
using DortaTor.Hardware.Registers;
using DortaTor.Memory;
using DortaTor.Memory.Enumerables;

namespace Clock.Components
{
    public class StandardClockController : IClockController
    {
        /// <summary>
        /// One lock serializes register reads and writes, I/O update pulses, replacement of the
        /// port set and forwarding of port events.
        /// </summary>
        private object _lockObject;
        private IEnumerable<IPort> _ports;
        private bool _isReadEnabled;

        public StandardClockController(BitField ioUpdateField, IPinField resetPin, IPinField syncPin,
            IPortController portController)
        {
            _lockObject = new object();
            // Reads start disabled, so ReadRegisters does nothing until IsReadEnabled is set to
            // true.
            _isReadEnabled = false;

            IsAutoIOUpdateEnabled = true;

            IOUpdateField = ioUpdateField;
            if (IOUpdateField != null)
            {
                // The field must belong to exactly one register. If none is found, SingleOrDefault
                // yields null and the exception below is thrown. If more than one is found,
                // SingleOrDefault throws by itself.
                IOUpdateRegister = new MapComponentContextEnumerable<Register>(IOUpdateField).SingleOrDefault();
                if (IOUpdateRegister == null)
                {
                    throw new System.InvalidOperationException("Corresponding I/O update register was not found.");
                }
            }

            PortController = portController;
            ResetPin = resetPin;
            SyncPin = syncPin;
            // Starting with an empty array means Ports and the handler loops never see null.
            _ports = new IPort[0];
        }
        
        protected virtual void OnRegisterRead(RegisterEventArgs e)
        {
            if (RegisterRead != null)
            {
                RegisterRead(this, e);
            }
        }

        protected virtual void OnRegisterWrite(RegisterEventArgs e)
        {
            if (RegisterWrite != null)
            {
                RegisterWrite(this, e);
            }
        }
        
        protected virtual void OnIsReadEnabledChanged(System.EventArgs e)
        {
            if (IsReadEnabledChanged != null)
            {
                IsReadEnabledChanged(this, e);
            }
        }

        #region Events

        public event System.EventHandler<RegisterEventArgs> RegisterRead;

        public event System.EventHandler<RegisterEventArgs> RegisterWrite;

        public event System.EventHandler IsReadEnabledChanged;

        #endregion

        #region Properties
        
        public IRegisterController RegisterController { get; set; }
        
        /// <summary>
        /// True only when an update field was passed to the constructor, in which case
        /// IOUpdateRegister was also resolved.
        /// </summary>
        public bool HasIOUpdate { get { return (IOUpdateField != null); } }

        public bool IsAutoIOUpdateEnabled { get; set; }

        public bool IsReadEnabled
        {
            get
            {
                return _isReadEnabled;
            }
            set
            {
                _isReadEnabled = value;
                // The event is raised on every assignment, even when the value does not change.
                OnIsReadEnabledChanged(new System.EventArgs());
            }
        }

        // @cond no_docs
        public BitField IOUpdateField { get; private set; }
        // @endcond

        // @cond no_docs
        public DortaTor.Common.IRegister IOUpdateRegister { get; private set; }
        // @endcond
        
        // @cond no_docs
        public IPortController PortController { get; private set; }
        // @endcond

        // @cond no_docs
        public IPinField ResetPin { get; private set; }
        // @endcond

        // @cond no_docs
        public IPinField SyncPin { get; private set; }
        // @endcond

        // @cond no_docs
        public IEnumerable<IPort> Ports
        {
            get
            {
                return _ports;
            }
            set
            {
                lock (_lockObject)
                {
                    // Handlers are removed from the old ports before the set is replaced. A
                    // dropped port stops causing writes, and a port present in both sets ends up
                    // with one subscription.
                    _RemovePortHandlers();

                    if (value != null)
                    {
                        _ports = value;
                    }
                    else
                    {
                        // Assigning null stores an empty array instead.
                        _ports = new IPort[0];
                    }

                    _AddPortHandlers();
                }
            }
        }
        // @endcond
        #endregion

        #region Methods

        // @cond no_docs
        private void _PerformIOUpdate()
        {
            if (HasIOUpdate)
            {
                // The field is set to 1 for the write and then back to 0 only in memory, so the
                // controller receives one write with the bit set.
                IOUpdateField.Data = 1;
                RegisterController.Write(IOUpdateRegister);
                IOUpdateField.Data = 0;
            }
        }
        // @endcond

        // @cond no_docs
        private void _Port_DataChanged(object sender, System.EventArgs e)
        {
            lock (_lockObject)
            {
                var port = sender as IPort;
                // Events from ports outside the current set are ignored.
                if (Ports.Contains(port))
                {
                    PortController.Write(port);
                }
            }
        }

        private void _Port_DirectionChanged(object sender, System.EventArgs e)
        {
            lock (_lockObject)
            {
                var port = sender as IPort;
                if (Ports.Contains(port))
                {
                    PortController.SetDirection(port);
                }
            }
        }

        private void _RemovePortHandlers()
        {
            foreach (var port in _ports)
            {
                port.DataChanged -= _Port_DataChanged;
                port.DirectionChanged -= _Port_DirectionChanged;
            }
        }

        private void _AddPortHandlers()
        {
            foreach (var port in _ports)
            {
                port.DataChanged += _Port_DataChanged;
                port.DirectionChanged += _Port_DirectionChanged;
            }
        }
        // @endcond

        public void ReadBitField(BitField field)
        {
            // Reads every register that MapComponentContextEnumerable yields for the field,
            // through ReadRegisters, so the same lock, enable check and update pulse apply.
            ReadRegisters(new MapComponentContextEnumerable<Register>(field));
        }

        public void WriteBitField(BitField field)
        {
            WriteRegisters(new MapComponentContextEnumerable<Register>(field));
        }

        public void ReadRegister(DortaTor.Common.IRegister register)
        {
            ReadRegisters(new[] { register });
        }

        public void WriteRegister(DortaTor.Common.IRegister register)
        {
            WriteRegisters(new[] { register });
        }

        public void ReadRegisters(IEnumerable<DortaTor.Common.IRegister> registers)
        {
            lock (_lockObject)
            {
                // When reads are disabled, the call returns without touching any register or
                // raising any event.
                if (IsReadEnabled)
                {
                    if (IsAutoIOUpdateEnabled)
                    {
                        _PerformIOUpdate();
                    }

                    // Each register's Data is replaced by the controller's result, and
                    // RegisterRead is raised after that register is updated.
                    foreach (var register in registers)
                    {
                        register.Data = RegisterController.Read(register);
                        OnRegisterRead(new RegisterEventArgs(register));
                    }
                }
            }
        }

        public void WriteRegisters(IEnumerable<DortaTor.Common.IRegister> registers)
        {
            lock (_lockObject)
            {
                // write registers
                foreach (var register in registers)
                {
                    RegisterController.Write(register);
                    OnRegisterWrite(new RegisterEventArgs(register));
                }

                // register io update
                if (IsAutoIOUpdateEnabled)
                {
                    _PerformIOUpdate();
                }
            }
        }

        public void Reset()
        {
            if (ResetPin != null)
            {
                // The pin is driven to 0 and then to 1. Reset and Sync do not take the lock and do
                // nothing when their pin is null.
                ResetPin.Data = 0;
                ResetPin.Data = 1;
            }
        }

        public void Sync()
        {
            if (SyncPin != null)
            {
                SyncPin.Data = 0;
                SyncPin.Data = 1;
            }
        }

        /// <summary>
        /// Unlike the automatic pulse, this ignores IsAutoIOUpdateEnabled, and it still does
        /// nothing when there is no update field.
        /// </summary>
        public void PerformIOUpdate()
        {
            lock (_lockObject)
            {
                _PerformIOUpdate();
            }
        }

        #endregion
    }
}
