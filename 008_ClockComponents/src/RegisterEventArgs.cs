using System;
using DortaTor.Common;

namespace Clock.Components
{
    /// <summary>
    /// Provides information about a register.
    /// </summary>
    public class RegisterEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RegisterEventArgs"/> class.
        /// </summary>
        /// <param name="register">Register that triggered</param>
        public RegisterEventArgs(IRegister register)
        {
            // The register that was read or written; its Data holds the value that was just
            // transferred.
            Register = register;
        }

        /// <summary>
        /// Gets the register.
        /// </summary>
        public IRegister Register { get; private set; }
    }
}
