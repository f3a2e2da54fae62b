namespace DortaTor.Common
{
    /// <summary>
    /// Represents a register: its address and its data.
    /// </summary>
    public interface IRegister
    {
        /// <summary>Gets the address.</summary>
        int Address { get; }
        /// <summary>Gets or sets the data.</summary>
        BitVector Data { get; set; }
    }
}
