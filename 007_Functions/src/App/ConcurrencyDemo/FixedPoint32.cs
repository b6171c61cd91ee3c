/*
 * Stores a float as 16.16 fixed point: a signed whole part and an unsigned fraction in 65536ths,
 * packed on 2-byte boundaries.
 */
using System;
using System.Runtime.InteropServices;

namespace App.ConcurrencyDemo
{
	[StructLayout(LayoutKind.Sequential, Pack = 2)]
	internal struct FixedPoint32
	{
		public short Whole;
		public ushort Frac;

		public static FixedPoint32 FromSingle(float value)
		{
			bool negative = value < 0;
			float abs = Math.Abs(value);
			int whole = (int)Math.Truncate(abs);
			int frac = (int)Math.Round((abs - whole) * 65536.0);
			// A fraction within half a step of 1 rounds to 65536, which does not fit the ushort,
			// so it carries into the whole part instead.
			if (frac >= 65536) { frac = 0; whole++; }
			short wholeShort = (short)Math.Min(whole, short.MaxValue);
			// Negative values take the next lower Whole plus a positive Frac; -2.5 gives Whole -3 with Frac 32768.
			if (negative)
			{
				wholeShort = (short)-wholeShort;
				if (frac != 0) { wholeShort--; frac = 65536 - frac; }
			}
			return new FixedPoint32 { Whole = wholeShort, Frac = (ushort)frac };
		}
	}
}
