/*
 * Treats null, or the MinValue of a built-in numeric type or of DateTime, as a "logical null".
 * IsLogicalNull checks a value against that rule, and GetLogicalNull returns the matching sentinel
 * for a type. Any other type counts as null only when the reference is null, and its sentinel is
 * null.
 */
using System;

namespace Norlanor.Util
{

	public class NullUtil
	{
		public static bool IsLogicalNull(object obj)
		{
			bool retVal = false;
			
			if (obj == null)
			{
				retVal = true;
			}
			else
			{
				// Equals on a boxed value matches only the same type, so each case compares
				// against that type's own MinValue. Byte, char, string and similar codes have no
				// case and return false.
				switch (Type.GetTypeCode(obj.GetType().UnderlyingSystemType))
				{
					case TypeCode.Int16:
						retVal = short.MinValue.Equals(obj);
						break;
					// For unsigned types MinValue is 0, so a stored zero counts as a logical null.
					case TypeCode.UInt16:
						retVal = ushort.MinValue.Equals(obj);
						break;
					case TypeCode.Int32:
						retVal = int.MinValue.Equals(obj);
						break;
					case TypeCode.UInt32:
						retVal = uint.MinValue.Equals(obj);
						break;
					case TypeCode.Int64:
						retVal = long.MinValue.Equals(obj);
						break;
					case TypeCode.UInt64:
						retVal = ulong.MinValue.Equals(obj);
						break;
					case TypeCode.Single:
						retVal = float.MinValue.Equals(obj);
						break;
					case TypeCode.Double:
						retVal = double.MinValue.Equals(obj);
						break;
					case TypeCode.Decimal:
						decimal d = decimal.MinValue;
						retVal = d.Equals(obj);
						break;
					case TypeCode.DateTime:
						DateTime dt = DateTime.MinValue;
						retVal = dt.Equals(obj);
						break;
				}
			}

			return retVal;
		}

		public static object GetLogicalNull(Type t)
		{
			object retVal = null;

			switch (Type.GetTypeCode(t.UnderlyingSystemType))
			{
				case TypeCode.Int16:
					retVal = short.MinValue;
					break;
				case TypeCode.UInt16:
					retVal = ushort.MinValue;
					break;
				case TypeCode.Int32:
					retVal = int.MinValue;
					break;
				case TypeCode.UInt32:
					retVal = uint.MinValue;
					break;
				case TypeCode.Int64:
					retVal = long.MinValue;
					break;
				case TypeCode.UInt64:
					retVal = ulong.MinValue;
					break;
				case TypeCode.Single:
					retVal = float.MinValue;
					break;
				case TypeCode.Double:
					retVal = double.MinValue;
					break;
				case TypeCode.Decimal:
					retVal = decimal.MinValue;
					break;
				case TypeCode.DateTime:
					retVal = DateTime.MinValue;
					break;
			}

			return retVal;
		}


	}
}
