using System;
using System.Collections.Generic;

namespace Norlanor.Util
{

	/// <summary>
	/// A number and string manipulation class that provides a simple way to convert large numbers into strings. The
	/// strings are base-36 (0-9,A-Z) encoded numbers. An example is the number 16,777,216, which would be "9ZLDS".
	/// </summary>
	public class Base36Util
	{
		private const string CHARACTERS = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

		/// <summary>
		/// Converts the origianl base-36 encoded string back into a number.
		/// </summary>
		/// <param name="value">The base-36 encoded string representing a number.</param>
		/// <returns>The long integer value.</returns>
		public static long Decode(string value)
		{
			List<char> intChars = new List<char>(Base36Util.CHARACTERS);
			// Upper-casing makes decoding case-insensitive, and leading zeros are dropped.
			// Reversing puts the least significant digit at power 0, so "1Z" gives 35 + 1*36 = 71.
			List<char> characters = new List<char>((value.ToUpper().TrimStart('0')).ToCharArray());
			characters.Reverse();

			long result = 0;
			int tempPower = 0;
			foreach (char character in characters)
			{
				result += intChars.IndexOf(character) * (long)Math.Pow(36, tempPower);
				tempPower++;
			}

			return result;
		}

		/// <summary>
		/// Converts a number into its base-36 encoded equivalant string.
		/// </summary>
		/// <param name="number">The long integer number to encode.</param>
		/// <returns>A String representing the long integer.</returns>
		public static string Encode(long number)
		{
			List<char> intChars = new List<char>(Base36Util.CHARACTERS);
			List<char> encodedChars = new List<char>();

			long remainingValue = number;
			// A zero number never enters the loop and encodes as an empty string. The padded
			// overload turns that into zeros.
			while (remainingValue != 0)
			{
				// Digits are produced least significant first, hence the Reverse. For 71: 71%36=35
				// gives 'Z', 71/36=1 gives '1', and reversing yields "1Z".
				encodedChars.Add(intChars[Convert.ToInt32(remainingValue % 36)]);
				remainingValue = remainingValue / 36;
			}
			encodedChars.Reverse();

			return new string(encodedChars.ToArray());
		}

		/// <summary>
		/// Converts a number into its base-36 encoded equivalant string.
		/// </summary>
		/// <param name="number">The long integer number to encode.</param>
		/// <param name="minPadding">Minimum padding for the equivalant string</param>
		/// <returns>A String representing the long integer with minimum padding.</returns>
		public static string Encode(long number, int minPadding)
		{
			string retVal = Encode(number);
			// Pads with leading zeros and never truncates, so Encode(71, 4) is "001Z".
			while (retVal.Length < minPadding)
			{
				retVal = "0" + retVal;
			}
			return retVal;
		}
	}
}
