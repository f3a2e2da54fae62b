/*
 * Exercises the bit-level building blocks. BitVector is parsed, printed, joined, sliced and
 * converted, and BitGroup passes field change notifications up to its own DataChanged. Each
 * assertion traces concrete values through these operations.
 */
using System;
using DortaTor.Common;
using DortaTor.Common.BitFields;
using Xunit;

namespace DortaTor.Tests
{
    public class CommonTests
    {
        [Fact]
        public void BitVector_ParsesAndFormatsInBases2And16()
        {
            // "1f" is read as hex into 10 bits, so the hex form pads to three digits (ceil of
            // 10/4) and the binary form to ten. Parsing the hex string back with no base or length
            // still compares equal.
            var v = BitVector.Parse("1f", 16, 10);
            Assert.Equal("01f", v.ToString());
            Assert.Equal("0000011111", v.ToString(2));
            Assert.Equal(v, BitVector.Parse(v.ToString()));
            // The 2-bit length truncates binary 1011 to its low bits 11, which is 3.
            Assert.Equal(3, (int)BitVector.Parse("1011", 2, 2));
            Assert.Throws<FormatException>(() => BitVector.Parse("102", 2, 8));
        }

        [Fact]
        public void BitVector_JoinsWithLeftOperandHighAndWritesLowByteFirst()
        {
            // The byte array is low byte first, so the right operand is 0x5634. Joining puts the
            // left operand on top: 0x12 followed by 0x5634 gives the 24-bit value 0x125634.
            var v = new BitVector(8, 0x12) + new BitVector(new byte[] { 0x34, 0x56 });
            Assert.Equal(24, v.Length);
            Assert.Equal(new byte[] { 0x34, 0x56, 0x12 }, v.ToBytes());
            Assert.Equal(0x1, (int)v[23, 20]);
            // 0x1F is cut to the 4-bit slice, so only F lands in bits 3..0, turning 0x125634 into
            // 0x12563F. Reversing 4-bit 0001 gives 1000, which is 8.
            v[3, 0] = 0x1F;
            Assert.Equal(0x12563F, (int)v);
            Assert.Equal(0x8, (int)new BitVector(4, 1).Reverse());
        }

        [Fact]
        public void BitVector_EqualityIgnoresLengthAndConversionsTruncate()
        {
            Assert.True(new BitVector(8, 0xF9) == (BitVector)0xF9);
            // true joined with a 1-bit zero is binary 10, which is 2, so it differs from 1
            // whatever the lengths.
            Assert.True(new BitVector(8, 1) != (BitVector)true + new BitVector(1));
            Assert.Equal(0xFF, (byte)new BitVector(12, 0x3FF));
            Assert.Equal(-1, (short)new BitVector(16, 0xFFFF));
            Assert.True((bool)new BitVector(3, 4));
            // The int -1 converts to a 32-bit vector, so the ulong result carries 32 set bits, not
            // 64.
            Assert.Equal(0xFFFFFFFFUL, (ulong)(BitVector)(-1));
        }

        [Fact]
        public void BitGroup_StillNotifiesFieldChangesAfterASetThatThrew()
        {
            var group = new BitGroup("G", "", 4);
            var field = new SimpleBitField("A", "", new BitVector(4));
            group.AddFullField(0, field);
            bool writeFails = true;
            // The first set through the group fails inside the field's handler. Afterwards the
            // group must still relay the field's own change, and the failed set must add no
            // notification, so the count is exactly 1.
            field.DataChanged += (s, e) => { if (writeFails) throw new InvalidOperationException("write failed"); };
            int changes = 0;
            group.DataChanged += (s, e) => changes++;

            Assert.Throws<InvalidOperationException>(() => group.Data = 1);
            writeFails = false;
            field.Data = 2;

            Assert.Equal(1, changes);
        }
    }
}
