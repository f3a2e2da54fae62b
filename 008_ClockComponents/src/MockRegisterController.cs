/*
 * Stands in for a hardware register controller by keeping one bit vector per register address in a
 * dictionary. Writes store a vector built from the register's data. Reads return the stored
 * vector, or a new vector sized to the register's data length for an address that was never
 * written.
 */
using DortaTor.Common;
using DortaTor.Hardware.Registers;
using System.Collections.Generic;

namespace Clock.Components
{
    /// <summary>
    /// Represents a register controller that keeps register data in memory.
    /// </summary>
    public class MockRegisterController : IRegisterController
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MockRegisterController"/> class.
        /// </summary>
        public MockRegisterController()
        {
            RegisterData = new Dictionary<int, BitVector>();
        }
        
        public Dictionary<int, BitVector> RegisterData { get; private set; }

        public BitVector Read(IRegister register)
        {
            BitVector registerData;

            if (RegisterData.ContainsKey(register.Address))
            {
                registerData = RegisterData[register.Address];
            }
            else
            {
                // The fallback vector is not stored, so reading an unwritten address adds no
                // dictionary entry.
                registerData = new BitVector(register.Data.Length);
            }

            return registerData;
        }

        public void Write(IRegister register)
        {
            var registerData = new BitVector(register.Data);
            // An existing address is overwritten and a new one is added, so each address keeps
            // only its most recent write.
            if (RegisterData.ContainsKey(register.Address))
            {
                RegisterData[register.Address] = registerData;
            }
            else
            {
                RegisterData.Add(register.Address, registerData);
            }
        }
    }
}
