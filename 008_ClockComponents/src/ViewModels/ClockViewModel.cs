/*
 * Builds the view-model layer for one clock product and the hardware selection around it.
 * ClockViewModel creates the product from its ID and parses the memory-map XML stream into a
 * MemoryMap. It takes the product's SPI, I2C and GPIO protocols and builds a
 * StandardClockController from the reset and sync pin groups and an IO-update bit field. It then
 * creates the functional and register map view models, which share one event aggregator and that
 * controller. Bit-field write requests published on the aggregator go to hardware through the
 * controller, and reads only become possible once AttachHandlers has attached protocol handlers.
 * PeripheralManagerViewModel lists connected boards, optionally filtered by name, and tracks the
 * chosen one by serial number or instance; RegisterMapViewModel keeps a list of registers whose
 * data differs from the last hardware value.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Input;
using System.Xml.Linq;

using Microsoft.Practices.Prism.Commands;
using Microsoft.Practices.Prism.Events;
using Microsoft.Practices.Prism.ViewModel;
using DortaTor.Clock.Products;
using DortaTor.Common;
using DortaTor.Hardware.Peripheral;
using DortaTor.Hardware.Products;
using DortaTor.Hardware.Protocols;
using DortaTor.Hardware.Protocols.Gpio;
using DortaTor.Hardware.Protocols.I2C;
using DortaTor.Hardware.Protocols.Spi;
using DortaTor.Memory;
using DortaTor.Memory.Coda.Beta;
using DortaTor.Memory.Enumerables;
using DortaTor.Memory.Maps;
using DortaTor.Memory.Wpf.Events;
using DortaTor.Memory.Wpf.ViewModels;
using Clock.Components.Commands;

namespace Clock.Components.ViewModels
{
    /// <summary>
    /// will contain all the viewmodels relevant for a handling a single clock type
    /// </summary>
    public abstract class ClockViewModel : NotificationObject, IViewModelProvider
    {
        #region Fields

        /// <summary>
        /// Held as the concrete type so the constructor and handler methods can set
        /// RegisterController, IsReadEnabled and Ports; outside code sees it only through the
        /// Controller property.
        /// </summary>
        StandardClockController _controller;
        /// <summary>
        /// Remembers which protocol's register controller is installed, so AttachHandlers can
        /// rebuild the same one once handlers exist.
        /// </summary>
        RegisterProtocolIndicators _activeRegisterProtocol;
        /// <summary>
        /// Backing value for CanShowViewModel; every write also raises CanShowViewModelChanged.
        /// </summary>
        Boolean _areChildViewsEnabled;
        #endregion

        #region Constructor

        /// <summary>
        /// Constructs a <see cref="Clock.Components.ViewModels.ClockViewModel"/> object.
        /// </summary>
        /// <param name="productID"></param>
        /// <param name="memoryMapStream"></param>
        /// <param name="groupViewFactory"></param>
        /// <param name="statusRegisterAddresses"></param>
        protected ClockViewModel(string productID,
            Stream memoryMapStream,
            IViewFactory groupViewFactory,
            IEnumerable<int> statusRegisterAddresses)
            : this(productID, memoryMapStream, groupViewFactory, statusRegisterAddresses, "ioupdate_reg")
        { }

        /// <summary>
        /// Constructs a <see cref="Clock.Components.ViewModels.ClockViewModel"/> object.
        /// </summary>
        /// <param name="productID"></param>
        /// <param name="memoryMapStream"></param>
        /// <param name="groupViewFactory"></param>
        /// <param name="statusRegisterAddresses"></param>
        /// <param name="ioUpdateFieldName"></param>
        protected ClockViewModel(string productID, 
            Stream memoryMapStream, 
            IViewFactory groupViewFactory, 
            IEnumerable<int> statusRegisterAddresses,
            string ioUpdateFieldName)
        {
            // Create new product from the identifier
            var cpf = new ClockProductFamily();
            // The product's Protocols list is searched below, so it must contain one instance of
            // each of the three protocol types.
            WrappedProduct = cpf.CreateProduct(productID);
            GroupViewFactory = groupViewFactory;
            
            // Create the event aggregator
            EventAggregator = new EventAggregator();
            // Any child view model that publishes WriteFieldRequestEvent on this aggregator has
            // its bit field written to hardware by _BitFieldWriteRequestHandler.
            EventAggregator.GetEvent<WriteFieldRequestEvent>().Subscribe(_BitFieldWriteRequestHandler);

            // Generate the memory map
            MemoryMap = _GenerateMemoryMap(memoryMapStream);

            // Fetching protocols
            SpiProtocol = WrappedProduct.Protocols.First(p => p.GetType().Equals(typeof(HscSpiProtocol))) as HscSpiProtocol;
            // The match compares runtime types exactly, so a subclass of a protocol type is not
            // found. First throws InvalidOperationException if no protocol matches, and the
            // constructor then fails.
            I2CProtocol = WrappedProduct.Protocols.First(p => p.GetType().Equals(typeof(HscI2CProtocol))) as HscI2CProtocol;
            GpioProtocol = WrappedProduct.Protocols.First(p => p.GetType().Equals(typeof(GpioProtocol))) as GpioProtocol;

            // Grabbing pin groups
            var resetPinGroup = GpioProtocol.PinGroups.FirstOrDefault(pg => pg.ID.Equals("RESETB"));
            // Both pin-group lookups use FirstOrDefault, so a product without a RESETB or SYNCB
            // group gives the controller null instead of failing here.
            var syncPinGroup = GpioProtocol.PinGroups.FirstOrDefault(pg => pg.ID.Equals("SYNCB"));

            // Create the clock controller
            _controller = new StandardClockController(_GetBitFieldOrNull(ioUpdateFieldName),
                resetPinGroup,
                syncPinGroup,
                GpioProtocol.CreatePortController());
            // The IO-update field lookup just above reads MemoryMap, so the map must be generated
            // before the controller is built. An unknown field name passes null to the controller.
            // SPI is installed first to match the default protocol set below.
            _controller.RegisterController = SpiProtocol.CreateRegisterController();
            
            // At this point we do not have a handler on which to read
            // Also we enter the serial protocol as SPI
            _controller.IsReadEnabled = false;
            // Set on the field rather than through ActiveRegisterProtocol, so the register
            // controller is not rebuilt and no PropertyChanged is raised during construction.
            _activeRegisterProtocol = RegisterProtocolIndicators.Spi;
            // The functional map gets the shared aggregator, which is how its bit-field write
            // requests reach this class.
            FunctionalMap = new FunctionalMapViewModel(MemoryMap.FunctionalGroupMap, EventAggregator);

            // Addresses that match no register in the map are dropped silently, so an unknown
            // status address never fails construction.
            var statusRegisters = _GetStatusRegisters(statusRegisterAddresses);
            // RegisterMapViewModel subscribes to the controller's read and write events, so it
            // must receive the same controller that performs the I/O.
            RegisterMap = new RegisterMapViewModel(MemoryMap.RegisterMap, EventAggregator, statusRegisters, Controller);

            // No outside subscriber can be attached yet, so the event raised by this setter has no
            // listeners here.
            AreChildViewsEnabled = true;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Assigned once in the constructor from the parsed XML; every register and bit-field
        /// lookup in this class searches it.
        /// </summary>
        public MemoryMap MemoryMap
        {
            get;
            private set;
        }

        public IClockController Controller
        {
            get
            {
                return _controller;
            }
        }

        public FunctionalMapViewModel FunctionalMap
        {
            get;
            private set;
        }

        public RegisterMapViewModel RegisterMap
        {
            get;
            private set;
        }

        /// <summary>
        /// The setter notifies even when the value does not change, so listeners re-query
        /// CanShowViewModel on every assignment.
        /// </summary>
        public Boolean AreChildViewsEnabled
        {
            get
            {
                return _areChildViewsEnabled;
            }
            set
            {
                _areChildViewsEnabled = value;
                OnCanShowViewModelChanged(new EventArgs());
                RaisePropertyChanged("AreChildViewsEnabled");
            }
        }

        /// <summary>
        /// Any value other than I2C installs SPI. PropertyChanged is raised even when the protocol
        /// is unchanged, and each assignment builds a new register controller.
        /// </summary>
        public RegisterProtocolIndicators ActiveRegisterProtocol
        {
            get
            {
                return _activeRegisterProtocol;
            }
            set
            {
                _SetupRegisterProtocol(value);
                RaisePropertyChanged("ActiveRegisterProtocol");
            }
        }

        /// <summary>
        /// Lists every value of RegisterProtocolIndicators in declaration order, for binding a
        /// protocol chooser to ActiveRegisterProtocol.
        /// </summary>
        public IEnumerable<RegisterProtocolIndicators> RegisterProtocols
        {
            get
            {
                return Enum.GetValues(typeof(RegisterProtocolIndicators)).Cast<RegisterProtocolIndicators>();
            }
        }

        public HscSpiProtocol SpiProtocol
        {
            get;
            private set;
        }

        public HscI2CProtocol I2CProtocol
        {
            get;
            private set;
        }

        public GpioProtocol GpioProtocol
        {
            get;
            private set;
        }
        #endregion

        #region Protected Methods

        /// <summary>
        /// product wrapper for the clock see <see cref="DortaTor.Hardware.Products.Product"/>
        /// </summary>
        public Product WrappedProduct
        {
            // Replacing the product after construction does not refetch the protocols or rebuild
            // the controller; those still come from the original product.
            get;
            set;
        }

        protected IViewFactory GroupViewFactory
        {
            get;
            private set;
        }

        /// <summary>
        /// <see cref="Microsoft.Practices.Prism.Events.EventAggregator"/>
        /// </summary>
        protected IEventAggregator EventAggregator
        {
            // The child view models and the write-request subscription were made on the aggregator
            // present at construction, so assigning a new one later does not move them.
            get;
            set;
        }

        /// <summary>
        /// Gets a <see cref="DortaTor.Memory.BitField"/> within the <see cref="DortaTor.Memory.Maps.MemoryMap"/> by name.
        /// </summary>
        /// <param name="name">The name of the <see cref="DortaTor.Memory.BitField"/> to return.</param>
        /// <returns>The <see cref="DortaTor.Memory.BitField"/> with the specified name.</returns>
        public BitField GetBitField(string name)
        {
            // Same lookup as _GetBitFieldOrNull, but a missing name throws
            // InvalidOperationException instead of returning null.
            var bitField = _GetBitFieldOrNull(name);
            if (bitField == null) 
                throw new InvalidOperationException(string.Format("The memory map does not contain BitField \"{0}\".", name));
            return bitField;
        }


        /// <summary>
        /// Gets a <see cref="DortaTor.Memory.Register"/> within the <see cref="DortaTor.Memory.Maps.MemoryMap"/> by name.
        /// </summary>
        /// <param name="name">The name of the <see cref="DortaTor.Memory.Register"/> to return.</param>
        /// <returns>The <see cref="DortaTor.Memory.Register"/> with the specified name.</returns>
        public IRegister GetRegister(string name)
        {
            // Names are compared with exact string equality, and if several registers share a name
            // the first in map order wins.
            var register = MemoryMap.RegisterMap.MapItems.Where(reg => reg.Name.Equals(name)).FirstOrDefault();
            if (register == null) 
                throw new InvalidOperationException(string.Format("The memory map does not contain Register \"{0}\".", name));
            return register;
        }

        /// <summary>
        /// Gets a <see cref="DortaTor.Memory.Register"/> within the <see cref="DortaTor.Memory.Maps.MemoryMap"/> by its address.
        /// </summary>
        /// <param name="address">The address of the <see cref="DortaTor.Memory.Register"/> to return.</param>
        /// <returns>The <see cref="DortaTor.Memory.Register"/> at the specified address.</returns>
        public IRegister GetRegister(int address)
        {
            // Uses the same first-match rule by address; an address with no register throws
            // InvalidOperationException.
            var register = MemoryMap.RegisterMap.MapItems.Where(reg => reg.Address.Equals(address)).FirstOrDefault();
            if (register == null)
                throw new InvalidOperationException(string.Format("The memory map does not contain Register at address {0}.", address));
            return register;
        }

        /// <summary>
        /// wires the registers to the clock for reading and writing
        /// </summary>
        /// <param name="handlerFactory"></param>
        public void AttachHandlers(IProtocolHandlerFactory handlerFactory)
        {
            // create the register controller
            SpiProtocol.AttachHandler(handlerFactory);
            // Both serial protocols get handlers no matter which one is active, so switching
            // ActiveRegisterProtocol later needs no new call here.
            I2CProtocol.AttachHandler(handlerFactory);

            // Rebuilding the active protocol's register controller now re-evaluates Handler !=
            // null, which turns reads on once a handler was attached.
            _SetupRegisterProtocol(_activeRegisterProtocol);

            // The controller only gets GPIO ports when a handler was actually created; a null
            // handler leaves Ports null, so pin operations have no ports to use.
            var handler = GpioProtocol.AttachHandler(handlerFactory);
            if (handler != null)
            {
                _controller.Ports = GpioProtocol.Ports;
            }
            else
            {
                _controller.Ports = null;
            }
        }

        /// <summary>
        /// removes registers from read/write.
        /// </summary>
        public void RemoveHandlers()
        {
            // All three protocols are detached. The register controller object stays installed,
            // but reads are disabled below until AttachHandlers runs again.
            SpiProtocol.RemoveHandler();
            I2CProtocol.RemoveHandler();
            GpioProtocol.RemoveHandler();

            _controller.IsReadEnabled = false;
            _controller.Ports = null;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Builds a fresh register controller from the chosen protocol and enables reads only if
        /// that protocol has a handler. Example: choosing I2C before AttachHandlers gives
        /// IsReadEnabled false; the same call after AttachHandlers gives true.
        /// </summary>
        private void _SetupRegisterProtocol(RegisterProtocolIndicators protocolIndicator)
        { 
            // determine which protocol connected and setup the register controller
            if(protocolIndicator == RegisterProtocolIndicators.I2C)
            {
                _controller.RegisterController = I2CProtocol.CreateRegisterController();
                _controller.IsReadEnabled = I2CProtocol.Handler != null;
                _activeRegisterProtocol = RegisterProtocolIndicators.I2C;
            }
            else
            {
                _controller.RegisterController = SpiProtocol.CreateRegisterController();
                _controller.IsReadEnabled = SpiProtocol.Handler != null;
                _activeRegisterProtocol = RegisterProtocolIndicators.Spi;
            }
        }

        /// <summary>
        /// creates the dialog viewmodel with write and read commands for a functional group
        /// </summary>
        /// <param name="groupViewModel"></param>
        /// <returns></returns>
        private FunctionalDialogViewModel _GetDialogViewModel(FunctionalGroupViewModel groupViewModel)
        {
            // The write and read commands share this one enumerable over the group's registers, so
            // both act on the same set.
            var registers = new MapComponentContextEnumerable<Register>(groupViewModel.WrappedGroup);
            // The write command goes into the constructor's loadCommand slot and the read command
            // into readCommand.
            return new FunctionalDialogViewModel(GroupViewFactory,
                groupViewModel,
                new ClockRegisterWriteCommand(Controller, registers),
                new ClockRegisterReadCommand(Controller, registers));
        }

        /// <summary>
        /// Only the read command is disposed, and only if it implements IDisposable; a null dialog
        /// view model is ignored.
        /// </summary>
        private void _DisposeDialogViewModel(FunctionalDialogViewModel dialogViewModel)
        {
            if (dialogViewModel != null)
            {
                var disposable = dialogViewModel.ReadCommand as IDisposable;
                if (disposable != null)
                {
                    disposable.Dispose();
                }
            }
        }

        /// <summary>
        /// get a bit field with the specified name or returns a null if not found
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        private BitField _GetBitFieldOrNull(string name)
        {
            // Returns the first bit field whose name matches exactly, or null if none does.
            return MemoryMap.BitFieldMap.MapItems.Where(bf => bf.Name.Equals(name)).FirstOrDefault();
        }

        /// <summary>
        /// stores the status registers in a array
        /// </summary>
        /// <param name="addresses"></param>
        /// <returns></returns>
        private IEnumerable<Register> _GetStatusRegisters(IEnumerable<int> addresses)
        {
            // The result keeps the order of the input addresses, and a repeated address adds the
            // same register twice. Example: addresses {5, 9, 5} with no register at 9 give [reg5,
            // reg5].
            var statusRegisters = new List<Register>();

            foreach (int address in addresses)
            {
                var statusRegister = MemoryMap.RegisterMap.MapItems.Where(reg => reg.Address.Equals(address)).FirstOrDefault();
                if (statusRegister != null)
                {
                    statusRegisters.Add(statusRegister);
                }
            }
            return statusRegisters;
        }

        /// <summary>
        /// handler for the EventAggregator event WriteFieldRequestEvent
        /// </summary>
        /// <param name="viewModel">Context (BitField) that sent the event</param>
        private void _BitFieldWriteRequestHandler(BitFieldViewModel viewModel)
        {
            // The write goes through whichever register controller is currently active. When
            // automatic IO update is off, an explicit IO update follows so the written value takes
            // effect without a separate user action.
            Controller.WriteBitField(viewModel.WrappedField);

            if (!Controller.IsAutoIOUpdateEnabled)
            {
                Controller.PerformIOUpdate();
            }
        }

        /// <summary>
        /// converts the memory map XML to actual memory map object
        /// </summary>
        /// <param name="stream"></param>
        /// <returns></returns>
        private static MemoryMap _GenerateMemoryMap(System.IO.Stream stream)
        {
            // The whole stream is parsed as XML before the factory converts it. The stream is
            // closed afterwards, so callers must not reuse it.
            var element = XElement.Load(stream);
            var factory = new CodaMemoryMapFactory();
            var memoryMap = factory.GenerateObject(element);
            stream.Close();

            return memoryMap;
        }
        #endregion

        #region IViewModelProvider Members

        /// <summary>
        /// Raised from the AreChildViewsEnabled setter so views re-check CanShowViewModel.
        /// </summary>
        public event EventHandler CanShowViewModelChanged;

        protected virtual void OnCanShowViewModelChanged(EventArgs e)
        {
            if (CanShowViewModelChanged != null)
                CanShowViewModelChanged(this, e);
        }

        /// <summary>
        /// The context parameter is ignored; every request gets the same answer from
        /// AreChildViewsEnabled.
        /// </summary>
        public bool CanShowViewModel(Object contextParameter)
        {
            return AreChildViewsEnabled;
        }

        /// <summary>
        /// helper function to create detail view of fieldgroup 
        /// </summary>
        /// <param name="contextParameter">name of the BLOCK, CHANNEL or FieldGroup to open detailview</param>
        /// <returns>FunctionalDialogViewmodel for the controller and the detail view</returns>
        Object IViewModelProvider.GetViewModel(Object contextParameter)
        {
            // The context must be a string naming a group in FunctionalMap.Groups; any other
            // object type fails this cast. Each call builds a new dialog view model with new
            // commands.
            string groupName = (string)contextParameter;
            FunctionalGroupViewModel selectedGroup = FunctionalMap.Groups[groupName];
            return _GetDialogViewModel(selectedGroup);
        }

        /// <summary>
        /// Anything that is not a FunctionalDialogViewModel becomes null and is ignored by
        /// _DisposeDialogViewModel.
        /// </summary>
        public void NotifyClosed(object viewModel)
        {
            _DisposeDialogViewModel(viewModel as FunctionalDialogViewModel);
        }

        #endregion

    }


    /// <summary>
    /// Contains the view and its viewmodel that holds all the necessary commands
    /// </summary>
    public class FunctionalDialogViewModel : NotificationObject
    {
        /// <summary>
        /// Only stores the four parts; no bit-field change handlers are attached here.
        /// </summary>
        public FunctionalDialogViewModel(IViewFactory groupViewFactory, 
            FunctionalGroupViewModel groupViewModel,
            ICommand loadCommand, 
            ICommand readCommand)
        {
            GroupViewFactory = groupViewFactory;
            GroupViewModel = groupViewModel;
            LoadCommand = loadCommand;
            ReadCommand = readCommand;
        }

        /// <summary>
        /// Raised by NotifyClosed after the bit-field handlers are detached.
        /// </summary>
        public event EventHandler Closed;

        public ICommand LoadCommand
        {
            get;
            private set;
        }

        public ICommand ReadCommand
        {
            get;
            private set;
        }

        public IViewFactory GroupViewFactory
        {
            get; private
            set;
        }

        public FunctionalGroupViewModel GroupViewModel
        {
            get; private
            set;
        }

        /// <summary>
        /// Read through to the group on each access, so a change to the group's display name shows
        /// on the next read.
        /// </summary>
        public string Title
        {
            get
            {
                return GroupViewModel.DisplayName;
            }
        }

        public bool IsDirty { get; private set; }

        private IEnumerable<RegisterViewModel> registers { get; set; }

        /// <summary>
        /// ORs the mismatch flag of every register, so IsDirty is true as soon as any one
        /// register's data differs from its comparison value. Example: three registers with one
        /// mismatch gives true.
        /// </summary>
        private void _Bitfield_DataChanged(object sender, EventArgs e)
        {
            bool dirty = false;

            foreach (var r in registers)
            {
                dirty |= !r.IsDataEqual;
            }

            IsDirty = dirty;
        }

        /// <summary>
        /// Walks sub-groups depth first, then subscribes each field's wrapped bit field at this
        /// level, covering the whole group tree.
        /// </summary>
        private void _AddBitfieldChangedEventHandler(FunctionalGroupViewModel vm)
        {
            foreach (var subitem in vm.Groups)
            {
                _AddBitfieldChangedEventHandler(subitem.Value);
            }

            foreach (var bf in vm.Fields)
            {
                bf.Value.WrappedField.DataChanged += _Bitfield_DataChanged;
            }
        }

        /// <summary>
        /// Mirrors _AddBitfieldChangedEventHandler over the same tree; each -= removes one
        /// subscription of this handler.
        /// </summary>
        private void _RemoveBitfieldChangedEventHandler(FunctionalGroupViewModel vm)
        {
            foreach (var subitem in vm.Groups)
            {
                _RemoveBitfieldChangedEventHandler(subitem.Value);
            }

            foreach (var bf in vm.Fields)
            {
                bf.Value.WrappedField.DataChanged -= _Bitfield_DataChanged;
            }
        }

        /// <summary>
        /// Handlers are detached before Closed is raised, so bit-field changes during or after
        /// close do not reach this object.
        /// </summary>
        public void NotifyClosed()
        {
            _RemoveBitfieldChangedEventHandler(GroupViewModel);

            if (Closed != null) 
                Closed(this, new EventArgs());
        }
    }


    /// <summary>
/// viewmodel for managing hardware 
/// </summary>
/// <remarks>
/// compatible products must be specified from the list of peripheral names
/// </remarks>
public class PeripheralManagerViewModel : ToolWindowViewModel
{
    #region Public Members

    /// <summary>
    /// The chained constructor runs first. An empty name list means every connected peripheral is
    /// accepted by Refresh.
    /// </summary>
    public PeripheralManagerViewModel(PeripheralManager manager, IEnumerable<string> compatPeripheralNames)
        : this (manager)
    {
        _compatiblePeripheralNames.AddRange(compatPeripheralNames);
    }

    #endregion
    
    #region Events

    public event EventHandler SelectedHardwareChanged;
    public event EventHandler IsSelectedHardwareConnectedChanged;

    #endregion

    #region Commands

    /// <summary>
    /// Created on first access and then reused, so bindings always get the same command instance.
    /// </summary>
    public ICommand RefreshCommand
    {
        get
        {
            if (_refreshCommand == null)
            {
                _refreshCommand = new DelegateCommand(
                    Refresh);
            }
            return _refreshCommand;
        }
    }

    public ICommand RefreshConnectedStatusCommand
    {
        get
        {
            if (_refreshConnectedStatusCommand == null)
            {
                _refreshConnectedStatusCommand = new DelegateCommand(
                    _RefreshConnectedStatus);
            }
            return _refreshConnectedStatusCommand;
        }
    }

    #endregion

    #region Public Properties

    /// <summary>
    /// Returns the live list, so names added by callers affect the filtering at the next Refresh.
    /// </summary>
    public List<string> CompatiblePeripheralNames
    {
        get
        {
            return _compatiblePeripheralNames;
        }
    }

    public ObservableCollection<PeripheralViewModel> ConnectedPeripherals
    {
        get
        {
            return _connectedPeripherals;
        }
    }

    /// <summary>
    /// gets or sets the selected board/programmer/peripheral
    /// </summary>
    public PeripheralViewModel SelectedPeripheral
    {
        get
        {
            return _selectedPeripheral;
        }
        // The remembered ID changes only when the new value is non-null. Setting null keeps the
        // old ID, so a later Refresh can reselect the same board when it reappears.
        set
        {
            _selectedPeripheral = value;
            IsOkayEnabled = SelectedPeripheral != null;
            _Update_SelectedPeripheral_ID();
            RaisePropertyChanged("SelectedPeripheral");
        }
    }

    public IPeripheralHardware SelectedHardware
    {
        get
        {
            return _selectedHardware;
        }
        private set
        {
            // Compares UniqueID with null propagation: null to null is no change, and a different
            // object with the same UniqueID is ignored. Example: old null and new UniqueID "A"
            // gives null != "A", so the hardware is taken and all notifications fire.
            if (_selectedHardware?.UniqueID != value?.UniqueID)
            {
                _selectedHardware = value;
                _Update_SelectedHardware_ID();
                OnSelectedHardwareChanged(new EventArgs());
                RaisePropertyChanged("SelectedHardware");
                RaisePropertyChanged("Status");
            }
        }
    }

    /// <summary>
    /// Only an empty serial number falls back to Instance; the result is the key used to match
    /// boards across refreshes.
    /// </summary>
    private string GetHardwareID(IPeripheralHardware hw)
    {
        var res = "";
        // Try to generate the id from the serial number
        res = hw.SerialNumber;

        // Fallback to the instance as a id if not serial number
        if (res == "")
        {
            res = hw.Instance;
        }

        return res;
    }
    private string GetHardwareID(PeripheralViewModel pvm)
    {
        return GetHardwareID(pvm.Hardware);
    }

    /// <summary>
    /// Null selections leave the stored ID unchanged; see the SelectedPeripheral setter.
    /// </summary>
    private void _Update_SelectedPeripheral_ID()
    {
        if (_selectedPeripheral != null)
        {
            _selectedPeripheralID = GetHardwareID(_selectedPeripheral);
        }
    }
    private void _Update_SelectedHardware_ID()
    {
        if (_selectedHardware != null)
        {
            _selectedHardwareID = GetHardwareID(_selectedHardware);
        }
    }

    /// <summary>
    /// Selects the listed peripheral whose ID matches the selected hardware. The loop does not stop
    /// early, so with duplicate IDs the last match wins; with no match the selection is left
    /// unchanged.
    /// </summary>
    public void AssertSelectedHardware()
    {
        if (SelectedHardware != null)
        {
            foreach (var connectedPeripheral in ConnectedPeripherals)
            {
                if (GetHardwareID(connectedPeripheral) == _selectedHardwareID)
                {
                    SelectedPeripheral = connectedPeripheral;
                }
            }
        }
    }

    /// <summary>
    /// Reports false whenever no hardware is selected, even if the stored flag is still true.
    /// </summary>
    public bool IsSelectedHardwareConnected
    {
        get
        {
            if (SelectedHardware == null)
            {
                return false;
            }
            return _isSelectedHardwareConnected;
        }
        private set
        {
            if (_isSelectedHardwareConnected != value)
            {
                _isSelectedHardwareConnected = value;
                OnIsSelectedHardwareConnectedChanged(new EventArgs());
                this.RaisePropertyChanged("IsSelectedHardwareConnected");
                this.RaisePropertyChanged("Status");
            }
        }
    }

    /// <summary>
    /// Connection status text of the selected hardware, shown in the main window's status bar.
    /// </summary>
    public string Status
    {
        // Both SelectedHardware and IsSelectedHardwareConnected raise PropertyChanged for Status,
        // since it derives from them.
        get
        {
            if (SelectedHardware == null)
            {
                return "No Hardware";
            }
            return IsSelectedHardwareConnected ? "Connected" : "Disconnected";
        }
    }
    #endregion

    #region Public Methods

    /// <summary>
    /// Rebuilds ConnectedPeripherals from the manager and then restores the selection by ID. If no
    /// ID was remembered, the first entry is chosen. If the remembered ID is absent,
    /// SelectedPeripheral keeps its previous object, which is no longer in the list. An empty list
    /// clears the selection but keeps the remembered ID.
    /// </summary>
    public void Refresh()
    {
        // Do not allow the HW instances to change out from underneath us
        lock (_manager)
        {
            _manager.RefreshHardware();

            ConnectedPeripherals.Clear();
            foreach (var hw in _manager.ConnectedHardware)
            {
                // An empty compatibility list disables filtering; otherwise the hardware's info
                // name must appear in the list exactly.
                if (CompatiblePeripheralNames.Count == 0)
                {
                    ConnectedPeripherals.Add(new PeripheralViewModel(hw));
                }
                else
                {
                    if (CompatiblePeripheralNames.Contains(hw.HardwareInfo.Name))
                    {
                        ConnectedPeripherals.Add(new PeripheralViewModel(hw));
                    }
                }
            }

            if (ConnectedPeripherals.Count > 0)
            {
                if (_selectedPeripheralID == "")
                {
                    SelectedPeripheral = ConnectedPeripherals[0];
                }
                else
                {
                    foreach (var connectedPeripheral in ConnectedPeripherals)
                    {
                        if (GetHardwareID(connectedPeripheral) == _selectedPeripheralID)
                        {
                            SelectedPeripheral = connectedPeripheral;
                            break;
                        }
                    }
                }
            }
            else
            {
                SelectedPeripheral = null;
            }
        }
    }

    /// <summary>
    /// Checks whether the committed hardware is still present by matching its ID among freshly
    /// refreshed hardware. Without committed hardware it skips the refresh and reports
    /// disconnected.
    /// </summary>
    private void _RefreshConnectedStatus()
    {
        // Do not allow the HW instances to change out from underneath us
        lock (_manager)
        {
            var newConnectedStatus = false;

            // Refresh the connected status only if we have previosly had a piece of hardware set
            if (_selectedHardware != null)
            {
                _manager.RefreshHardware();
                
                foreach (var hw in _manager.ConnectedHardware)
                {
                    if (GetHardwareID(hw) == _selectedHardwareID)
                    {
                        // Test if the connected piece of hardware has a different
                        // unique instance than the cached one
                        if (hw.UniqueID != SelectedHardware.UniqueID)
                        {
                            SelectedHardware = hw;
                            // The new PeripheralViewModel is not one of the ConnectedPeripherals
                            // entries until the next Refresh rebuilds that list.
                            SelectedPeripheral = new PeripheralViewModel(hw);
                        }

                        newConnectedStatus = true;
                        break;
                    }
                }
            }

            IsSelectedHardwareConnected = newConnectedStatus;
        }
    }

    /// <summary>
    /// Turns the peripheral picked in the list into the committed SelectedHardware and remembers
    /// its ID. The status refresh then runs after this lock is released and takes the same lock
    /// itself.
    /// </summary>
    protected override void OnValidatingProperties(CancelEventArgs e)
    {
        lock (_manager)
        {
            if (SelectedPeripheral != null)
            {
                SelectedHardware = SelectedPeripheral.Hardware;
                _selectedPeripheralID = GetHardwareID(SelectedHardware);
            }
            else
            {
                SelectedHardware = null;
            }
        }

        // Refresh the active hardware
        _RefreshConnectedStatus();
        
        // Allow the base class to handle the cancelation
        base.OnValidatingProperties(e);
    }

    protected virtual void OnSelectedHardwareChanged(EventArgs e)
    {
        if (SelectedHardwareChanged != null)
            SelectedHardwareChanged(this, e);
    }

    protected virtual void OnIsSelectedHardwareConnectedChanged(EventArgs e)
    {
        if (IsSelectedHardwareConnectedChanged != null)
            IsSelectedHardwareConnectedChanged(this, e);
    }

    #endregion

    #region Fields

    /// <summary>
    /// Used both as the hardware source and as the lock object that serialises refreshes and
    /// selection commits.
    /// </summary>
    private PeripheralManager _manager;
    private PeripheralViewModel _selectedPeripheral;
    private IPeripheralHardware _selectedHardware;
    /// <summary>
    /// Written only through IsSelectedHardwareConnected after construction, so change notifications
    /// stay consistent.
    /// </summary>
    private bool _isSelectedHardwareConnected = false;
    private ObservableCollection<PeripheralViewModel> _connectedPeripherals;
    private ICommand _refreshCommand;
    private ICommand _refreshConnectedStatusCommand;

    /// <summary>
    /// list of compatible products
    /// </summary>
    /// <remarks>
    /// connectedproducts gets updated on Refresh() and compared to this list
    /// if contains, then a PeripheralViewModel is added to ConnectedPeripherals
    /// </remarks>
    List<string> _compatiblePeripheralNames = new List<string>();
    /// <summary>
    /// Empty means nothing was chosen yet, which makes Refresh pick the first listed peripheral.
    /// </summary>
    private string _selectedPeripheralID = "";
    /// <summary>
    /// ID of the committed hardware; _RefreshConnectedStatus and AssertSelectedHardware match
    /// boards against it.
    /// </summary>
    private string _selectedHardwareID = "";

    
    #endregion
    #region Private Methods

    /// <summary>
    /// Constructs a <see cref="Clock.Components.ViewModels.PeripheralManagerViewModel"/> object.
    /// </summary>
    /// <param name="manager">The <see cref="DortaTor.Hardware.Peripheral.PeripheralManager"/> providing access to the available peripheral boards.</param>
    public PeripheralManagerViewModel(PeripheralManager manager)
        : base("Select Hardware", "")
    {
        // The peripheral list is created here, so it exists before any Refresh or binding reads
        // it.
        _manager = manager;
        _connectedPeripherals = new ObservableCollection<PeripheralViewModel>();

        _selectedPeripheral = null;
        _isSelectedHardwareConnected = false;
        _selectedHardware = null;

        ShowApply = false;
    }
    #endregion
}

    /// <summary>
    /// Thin wrapper that reads through to the hardware on every property access, so values are
    /// never cached here.
    /// </summary>
    public class PeripheralViewModel : NotificationObject
    {

        #region Commands

        public ICommand FlashStatusIndicatorCommand
        {
            get
            {
                if (_flashStatusIndicatorCommand == null)
                {
                    _flashStatusIndicatorCommand = new DelegateCommand(
                        FlashStatusIndicator);
                }
                return _flashStatusIndicatorCommand;
            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the product name of the peripheral.
        /// </summary>
        public string Name
        {
            get
            {
                return Hardware.HardwareInfo.Name;
            }
        }

        /// <summary>
        /// Gets the product description of the peripheral.
        /// </summary>
        public string Description
        {
            get
            {
                return Hardware.HardwareInfo.Description;
            }
        }

        public string Instance
        {
            get
            {
                return Hardware.Instance;
            }
        }

        /// <summary>
        /// An empty serial number is shown as a prompt text instead of a blank value.
        /// </summary>
        public string SerialNumber
        {
            get
            {
                string res = Hardware.SerialNumber;

                if (Hardware.SerialNumber == "")
                {
                    res = "Update Firmware!";
                }

                return res;
            }
        }

        public bool IsConnected
        {
            get
            {
                return Hardware.IsConnected;
            }
        }

        public string ToolTip
        {
            get
            {
                // Example: name "Board" and instance "2" give "Board (2)".
                return string.Concat(Name, " (", Instance, ")");
            }
        }

        /// <summary>
        /// gets unique ID of the wrapped hardware
        /// </summary>
        public string UniqueID
        {
            get
            {
                return Hardware.UniqueID;
            }
        }
        #endregion

        #region Public Methods

        public void FlashStatusIndicator()
        {
            Hardware.FlashStatusIndicator();
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Constructs a <see cref="Clock.Components.ViewModels.PeripheralViewModel"/> object.
        /// </summary>
        public PeripheralViewModel(IPeripheralHardware hardware)
        {
            Hardware = hardware;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Set only in the constructor; PeripheralManagerViewModel reads it to commit a selection
        /// and to build IDs.
        /// </summary>
        public IPeripheralHardware Hardware { get; private set; }

        #endregion

        #region Fields

        private ICommand _flashStatusIndicatorCommand;
        #endregion

    }

    /// <summary>
    /// Wraps each map register in a RegisterViewModel and tracks which wrappers currently hold data
    /// different from the last value read from or written to hardware.
    /// </summary>
    public class RegisterMapViewModel : MapComponentViewModelBase
    {
        #region Fields

        private List<IRegister> _allRegisters;
        private List<IRegister> _statusRegisters;
        /// <summary>
        /// Contains each wrapper at most once, guarded by the add and remove helpers.
        /// </summary>
        private List<IRegister> _updatedRegisters;
        #endregion

        #region Constructor

        public RegisterMapViewModel(GenericMap<Register> registerMap, IEventAggregator eventAggregator,
            IEnumerable<Register> statusRegisters, IClockController controller)
            : base(registerMap, eventAggregator)
        {
            _allRegisters = new List<IRegister>();
            _statusRegisters = new List<IRegister>();
            _updatedRegisters = new List<IRegister>();

            // Each map register is wrapped exactly once. Status membership is tested against the
            // original Register objects, but the wrapper is what gets stored.
            foreach (var register in registerMap.MapItems)
            {
                var registerViewModel = new RegisterViewModel(register, EventAggregator);
                _allRegisters.Add(registerViewModel);

                if (statusRegisters.Contains(register))
                {
                    _statusRegisters.Add(registerViewModel);
                }

                // Edits to a wrapper's data immediately move it into or out of the updated list.
                registerViewModel.DataChanged += _RegisterViewModel_DataChanged;
            }

            Controller = controller;
            // Every register read or write performed by the controller updates the tracking,
            // whichever command triggered it.
            Controller.RegisterRead += _Controller_RegisterRead;
            Controller.RegisterWrite += _Controller_RegisterWrite;
            // The command reads only the wrappers of the status registers found at construction.
            ReadStatusRegistersCommand = new ClockRegisterReadCommand(Controller,  _statusRegisters);
        }

        /// <summary>
        /// will read only the registers that are specified as status register
        /// </summary>
        public ICommand ReadStatusRegistersCommand
        {
            get;
            private set;
        }
        #endregion

        #region Properties

        public IClockController Controller
        {
            get;
            private set;
        }   

        public IEnumerable<IRegister> AllRegisters
        {
            get
            {
                return _allRegisters;
            }
        }

        internal IEnumerable<IRegister> StatusRegisters
        {
            get
            {
                return _statusRegisters;
            }
        }

        public IEnumerable<IRegister> UpdatedRegisters
        {
            get
            {
                // Returns a copy, so callers can enumerate it while reads and writes change the
                // underlying list.
                return _updatedRegisters.ToArray();
            }
        }
        #endregion

        #region Private Members

        /// <summary>
        /// After a read or write, the hardware value is set equal to the current data, so the
        /// wrapper compares equal and leaves the updated list. Example: data 0x3 against hardware
        /// 0x1 is listed; after a write both are 0x3 and it is removed.
        /// </summary>
        private void _TransitionData(IRegister register)
        {
            RegisterViewModel viewModel = _GetRegisterViewModel(register);
            if (viewModel != null)
            {
                viewModel.HardwareData = viewModel.Data;
                _ResolveUpdatedRegister(viewModel);
            }
        }

        private RegisterViewModel _GetRegisterViewModel(IRegister register)
        {
            RegisterViewModel viewModel = null;
            if (register is RegisterViewModel)
            {
                viewModel = (RegisterViewModel)register;
            }
            else
            {
                // Finds the wrapper for a raw register by reference. SingleOrDefault returns null
                // for a register not in this map, in which case _TransitionData does nothing, and
                // throws if two wrappers share one register.
                viewModel = AllRegisters.Where(r => ((r as RegisterViewModel).WrappedRegister == register)).SingleOrDefault() as RegisterViewModel;
            }
            return viewModel;
        }

        private void _ResolveUpdatedRegister(RegisterViewModel rvm)
        {
            // Equal data removes the wrapper from the updated list and unequal data adds it, so
            // the list always reflects the latest comparison.
            if (rvm.IsDataEqual)
            {
                _RemoveFromUpdatedRegisters(rvm);
            }
            else
            {
                _AddToUpdatedRegisters(rvm);
            }
        }

        private void _RemoveFromUpdatedRegisters(RegisterViewModel rvm)
        {
            if (_updatedRegisters.Contains(rvm))
            {
                _updatedRegisters.Remove(rvm);
            }
        }

        private void _AddToUpdatedRegisters(RegisterViewModel rvm)
        {
            if (!_updatedRegisters.Contains(rvm))
            {
                _updatedRegisters.Add(rvm);
            }
        }
        #endregion

        #region Event Handlers

        private void _Controller_RegisterRead(object sender, RegisterEventArgs e)
        {
            _TransitionData(e.Register);
        }

        private void _Controller_RegisterWrite(object sender, RegisterEventArgs e)
        {
            _TransitionData(e.Register);
        }

        private void _RegisterViewModel_DataChanged(object sender, EventArgs e)
        {
            // Only RegisterViewModel instances are subscribed in the constructor, so the cast
            // holds for every sender reaching here.
            var viewModel = (RegisterViewModel)sender;
            _ResolveUpdatedRegister(viewModel);
        }
        #endregion
    }
}
