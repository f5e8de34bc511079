/*
 * Formats numbers for display: WithSpaces groups the integer digits in threes, ThreeNonZeroDigits
 * picks the decimal places by size, GetMagnitude gives a rounded base-10 exponent and Th adds an
 * English ordinal suffix. The methods are static and independent, and Test logs sample outputs of
 * ThreeNonZeroDigits.
 */
using System;
using MelbeLia;

namespace MelbeLia
{
	/// <summary>
	/// Formatting helpers. WithSpaces rejects negative input and GetMagnitude needs a value above
	/// zero, which has a logarithm; the other methods take any value.
	/// </summary>
	public class Numbers
	{
		public static string WithSpaces( double value )
		{
			if ( value < 0 )
				throw new NotImplementedException( "Numbers less than 0 are not implemented yet" );
			// Values below 10000 come back ungrouped, so 9999 stays "9999".
			if ( value < 10000 )
				return value.ToString();
			var magnitude = Convert.ToInt32( Math.Log10( value ) ) / 3;
			var result = new
				System.Text.StringBuilder();
			var numbers = value.ToString();
			var fraction = "";
			// The fraction is split off at the current culture's decimal separator and appended
			// again after grouping.
			var point = numbers.IndexOf( System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator );
			if ( point >= 0 )
				{
					fraction = numbers.Substring( point );
					numbers = numbers.Substring( 0, point );
				}
			// The leading group holds length mod 3 digits: for 1234567.5 that is "1 ", then "234
			// 567", giving "1 234 567.5".
			var mod = numbers.Length% 3;
			if ( mod != 0 )
				{
					var firstChars = numbers.Substring( 0, mod );
					result.Append( firstChars );
					result.Append( " " );
					numbers = numbers.Substring( mod, numbers.Length - mod );
				}
			for (
				var i = 0;
				i < numbers.Length;
				i += 3)
				{
					if ( i > 0 )
						result.Append( " " );
					result.Append( numbers.Substring( i, 3 ) );
				}
			return
				result.Append( fraction ).ToString();
		}

		public static int GetMagnitude( double value )
		{
			// Convert.ToInt32 rounds to the nearest integer, so 500 (log 2.699) gives 3.
			return
				Convert.ToInt32( Math.Log10( value ) );
		}

		public static string ThreeNonZeroDigits( double value )
		{
			try
			{
				// Rounds to a whole number at 100 and up, to one decimal from 10, and to two
				// decimals below that: 12.345 gives "12.3" and 0.001 gives "0.00".
				if ( value >= 100 )
					return
						string.Format( "{0:#}",
									  value );
				if ( value >= 10 )
					return
						string.Format( "{0:0.0}",
									  value );
				return
					string.Format( "{0:0.00}",
								  value );
			}
			catch
			{
			}
			// Any exception during formatting yields "0".
			return
				"0";
		}

		public static void Test()
		{
			Log.Debug( "in: {0}, out: {1}",
					  0.001,
					  ThreeNonZeroDigits( 0.001 ) );
			Log.Debug( "in: {0}, out: {1}",
					  0.01,
					  ThreeNonZeroDigits( 0.01 ) );
			Log.Debug( "in: {0}, out: {1}",
					  0.1,
					  ThreeNonZeroDigits( 0.1 ) );
			Log.Debug( "in: {0}, out: {1}",
					  1,
					  ThreeNonZeroDigits( 1 ) );
			Log.Debug( "in: {0}, out: {1}",
					  12,
					  ThreeNonZeroDigits( 12 ) );
			Log.Debug( "in: {0}, out: {1}",
					  123,
					  ThreeNonZeroDigits( 123 ) );
			Log.Debug( "in: {0}, out: {1}",
					  1234,
					  ThreeNonZeroDigits( 1234 ) );
			Log.Debug( "in: {0}, out: {1}",
					  123.4,
					  ThreeNonZeroDigits( 123.4 ) );
			Log.Debug( "in: {0}, out: {1}",
					  123.456,
					  ThreeNonZeroDigits( 123.456 ) );
			Log.Debug( "in: {0}, out: {1}",
					  12.345,
					  ThreeNonZeroDigits( 12.345 ) );
		}

		public static string Th( int value )
		{
			switch ( value )
			{
				case 1:
					return
						"1st";
				case 2:
					return
						"2nd";
				case 3:
					return
						"3rd";
				// Any other value, including 0 and negatives, just gets "th" appended.
				default:
					return
						value + "th";
			}
		}
	}
}
