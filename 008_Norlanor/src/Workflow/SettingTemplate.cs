/*
 * Maps an XML "Setting" element whose Name, Type and Value are attribute strings. SettingType and
 * SettingValue resolve those strings on first read and cache the results.
 */
using System;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
	[XmlType("Setting")]
	public class SettingTemplate
	{
		private string _name;
		[XmlAttribute("Name")]
		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		private string _typeString;
		[XmlAttribute("Type")]
		public string TypeString
		{
			get { return _typeString; }
			set { _typeString = value; }
		}

		private string _valueString;
		[XmlAttribute("Value")]
		public string ValueString
		{
			get { return _valueString; }
			set { _valueString = value; }
		}

		private Type _type;
		private object _value;

		private bool _typeIsInitialized;
		private bool _valueIsInitialized;

		[XmlIgnore]
		public Type SettingType
		{
			get
			{
				if (!_typeIsInitialized)
				{
					_typeIsInitialized = true;
					// The flag is set first, so a null result from Type.GetType for an unknown
					// name is cached and not retried.
					_type = Type.GetType(_typeString);
				}

				return _type;
			}
		}

		[XmlIgnore]
		public object SettingValue
		{
			get
			{
				if (!_valueIsInitialized)
				{
					_valueIsInitialized = true;
					// Uses SettingType, so the type is resolved before the value; a null format
					// provider means the current culture's formatting.
					_value = Convert.ChangeType(_valueString, SettingType, null);
				}

				return _value;
			}
		}
	}
}
