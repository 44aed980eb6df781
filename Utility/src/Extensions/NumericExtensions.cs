/*
 * Clamps an int into a range and rounds a double to a number of significant digits.
 */
using System;

namespace Utility.Extensions
{

	public static class NumericExtensions
	{

		public static int Bound(this int a, int lower, int upper)
		{
			if (a < lower) { return lower; }
			else if (a > upper) { return upper; }
			return a;
		}
		
		public static double RoundToSignificantDigits(this double d, int digits)
		{
			if (d == 0) { return 0; }
			// Example: 1234.5 with 2 digits gives Log10 3.09, floor 3 plus 1, so scale is 10000;
			// 0.12345 rounds to 0.12, and 0.12 times 10000 gives 1200.
			double scale = System.Math.Pow(10, System.Math.Floor(System.Math.Log10(System.Math.Abs(d))) + 1);
			return scale * System.Math.Round(d / scale, digits);
		}
	}
}
