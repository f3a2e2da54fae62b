/*
 * Pin fields carry bit data and a direction vector with a change event; ports add an address and
 * indexed pin access.
 */
using System;

using DortaTor.Common;
using DortaTor.Common.DataFields;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Ports
{
	public enum PinDirection
	{
		Input = 0,
		Output = 1,
		In = Input,
		Out = Output,
	}

	public interface IPinField : IBitField, IDataField<BitVector>
	{
		BitVector Direction { get; set; }

		event EventHandler DirectionChanged;
	}

	public interface IPort : IPinField
	{
		int Address { get; }

		IPinField GetPin(int index);
	}
}
