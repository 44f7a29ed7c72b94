/*
 * Converts a setting's stored text into a boxed value of the kind named by a DataTypeEnum member,
 * using the Convert class for the integer, double, boolean and date cases.
 */
using System;

namespace Norlanor.Configuration.Generic
{

	public static class DataTypeHelper
	{
		
		public static object CalculateTypedValue(DataTypeEnum dataType, string stringValue)
		{
			object retVal = null;

			switch (dataType)
			{
				case DataTypeEnum.SETTINGTYPE_STRING:
					retVal = stringValue;
					break;
				case DataTypeEnum.SETTINGTYPE_INTEGER:
					retVal = Convert.ToInt32(stringValue);
					break;
				case DataTypeEnum.SETTINGTYPE_DOUBLE:
					retVal = Convert.ToDouble(stringValue);
					break;
				case DataTypeEnum.SETTINGTYPE_BOOLEAN:
					retVal = Convert.ToBoolean(stringValue);
					break;
				case DataTypeEnum.SETTINGTYPE_DATETIME:
					retVal = Convert.ToDateTime(stringValue);
					break;
			}

			// An enum value with no case returns null, while malformed text throws from the
			// matching Convert call.
			return retVal;
		}

		

	}
}
