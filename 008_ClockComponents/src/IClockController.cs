using System;
using System.Collections.Generic;
using System.Linq;

using DortaTor.Common;
using DortaTor.Memory;

namespace Clock.Components
{
    /// <summary>
    /// Public interface for the Clock Controller.  This interface abstracts all hardware-specific actions away from the UI.
    /// </summary>
    public interface IClockController
    {
        #region Methods

            void ReadBitField(BitField field);

            void WriteBitField(BitField field);

            void ReadRegister(IRegister register);

            void WriteRegister(IRegister register);

            void ReadRegisters(IEnumerable<IRegister> registers);

            void WriteRegisters(IEnumerable<IRegister> registers);

            /// <summary>
            /// Calls the Reset() method in the Register object.  This allows us to create a number of actions to give us a more complex task or reseting stuff
            /// </summary>
            void Reset();

            /// <summary>
            /// Completely sync Clock object with Chip
            /// </summary>
            void Sync();

            void PerformIOUpdate();

        #endregion

        #region Events

            event EventHandler<RegisterEventArgs> RegisterRead;

            event EventHandler<RegisterEventArgs> RegisterWrite;

            event EventHandler IsReadEnabledChanged;

        #endregion

        #region Properties
            /// <summary>
            /// Reports whether the chip offers an IO update operation.
            /// </summary>
            bool HasIOUpdate { get; }

            /// <summary>
            /// When true, writes are expected to be followed by an IO update without a separate
            /// call.
            /// </summary>
            bool IsAutoIOUpdateEnabled { get; set; }

            /// <summary>
            /// Changes to this value are announced through IsReadEnabledChanged.
            /// </summary>
            bool IsReadEnabled { get; }
        #endregion

    }
}
