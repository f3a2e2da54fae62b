/*
 * Wraps a Register for display and tracks whether its Data still matches HardwareData, a separate
 * value that outside code assigns. Data, Address, Length and SetSection pass straight through to
 * the wrapped register. The register's DataChanged event re-evaluates IsDataEqual, raises a Data
 * property change, and is re-raised with this view model as sender. Assigning HardwareData also
 * re-evaluates IsDataEqual, so a change on either side keeps the flag current.
 */
using System;

using DortaTor.Common;
using DortaTor.Memory;
using DortaTor.Memory.Coda;
using DortaTor.Memory.Wpf.ViewModels;
using Microsoft.Practices.Prism.Events;

namespace Clock.Components.ViewModels
{
    public class RegisterViewModel : MapComponentViewModelBase, IRegister, IBitAggregate
    {
        private BitVector _hardwareData;

        private bool _isDataEqual;

        public RegisterViewModel(Register register)
            : this(register, new EventAggregator()) { }

        public RegisterViewModel(Register register, IEventAggregator eventAggregator)
            : base(register, eventAggregator)
        {
            register.DataChanged += _WrappedRegister_DataChanged;
            // HardwareData starts from the register's current data.
            HardwareData = new BitVector(register.Data);
            // IsDataEqual is forced true after the setter's own comparison, marking the register
            // as unchanged at creation.
            IsDataEqual = true;
        }

        public Register WrappedRegister
        {
            get { return (Register)MapComponent; }
        }

        public BitVector HardwareData
        {
            get { return _hardwareData; }

            set
            {
                // Every assigned value is rebuilt at the register's length before comparing, so
                // HardwareData always matches the register whatever length was passed in.
                BitVector val = new BitVector(Length, value);
                // Only a differing value is stored and announced, so reassigning the same bits
                // raises no change.
                if (!val.Equals(this._hardwareData))
                {
                    _hardwareData = val;
                    _EvaluateIsDataEqual();
                    NotifyPropertyChanged("HardwareData");
                }
            }
        }

        public bool IsDataEqual
        {
            get { return _isDataEqual; }

            set
            {
                this._isDataEqual = value;
                NotifyPropertyChanged("IsDataEqual");
            }
        }

        void _WrappedRegister_DataChanged(object sender, EventArgs e)
        {
            _EvaluateIsDataEqual();
            NotifyPropertyChanged("Data");

            if (this.DataChanged != null)
            {
                DataChanged(this, e);
            }
        }

        private void _EvaluateIsDataEqual()
        {
            IsDataEqual = this.Data.Equals(HardwareData);
        }

        #region IRegister Members

        public int Address
        {
            get { return WrappedRegister.Address; }
        }

        public BitVector Data
        {
            get
            {
                return WrappedRegister.Data;
            }
            set
            {
                WrappedRegister.Data = value;
            }
        }

        public event EventHandler DataChanged;

        public int Length
        {
            get { return WrappedRegister.Length; }
        }

        public void SetSection(BitVector.Section section, BitVector value)
        {
            WrappedRegister.SetSection(section, value);
        }

        #endregion
    }
}
