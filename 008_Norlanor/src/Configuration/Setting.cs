/*
 * Represents one XML-stored setting whose value is kept as text and converted on demand to the
 * type named by SettingType. The first read of Value converts StringValue and caches the result,
 * and changing SettingType drops that cache so the next read converts again. Writing Value stores
 * the object together with its ToString text. It raises PropertyChanged and sets IsDirty only when
 * that text differs from the stored text.
 */
using System;
using System.ComponentModel;
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("setting")]
    public class Setting: INotifyPropertyChanged
    {
        string _category;
        string _key;
        string _stringValue;
        object _typedValue;
        SettingTypeEnum _settingType;
        bool _isDirty;

        [XmlAttribute("settingType")]
        public SettingTypeEnum SettingType
        {
            get { return _settingType; }
            set { _settingType = value; _typedValue = null; }
        }

        [XmlAttribute("value")]
        public string StringValue
        {
            get { return _stringValue; }
            set { _stringValue = value; }
        }

        [XmlAttribute("key")]
        public string Key
        {
            get { return _key; }
            // Keys are lowercased on assignment, so assigning a null key throws.
            set { _key = value.ToLower(); }
        }

        [XmlAttribute("category")]
        public string Category
        {
            get { return _category; }
            set { _category = value; }
        }

        [XmlIgnore]
        public Object Value
        {
            get
            {
                // A null cache means the value has not been converted yet. A type with no case in
                // CalculateTypedValue leaves the cache null, so the conversion runs again on every
                // read.
                if (_typedValue == null)
                    CalculateTypedValue();
                
                return _typedValue;
            }
            set
            {
                // check for equality first
                string stringValue = String.Empty;
                // Null is compared as the empty string. For example, writing 5 when StringValue is
                // "5" changes nothing and raises no event.
                if (value != null) 
                    stringValue = value.ToString();

                if (!stringValue.Equals(_stringValue))
                {
                    _typedValue = value;
                    _stringValue = stringValue;
                    // Fire value property as the changed property                    
                    OnPropertyChanged("Value");
                }
            }
        }

        [XmlIgnore]
        public bool IsDirty
        {
            get
            {
                return _isDirty;
            }
            set
            {
                // The flag is cleared only through this setter; OnPropertyChanged sets it after
                // each real value change.
                _isDirty = value;
            }
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public Setting()
        {
            _category = String.Empty;
            _key = String.Empty;
            _stringValue = String.Empty;
            _typedValue = null;
            _settingType = SettingTypeEnum.SETTINGTYPE_STRING;
            _isDirty = false;
        }

        private void CalculateTypedValue()
        {
            // Convert throws FormatException on an empty or malformed string such as "" or "abc",
            // and that exception surfaces from the Value getter.
            switch (_settingType)
            {
                case SettingTypeEnum.SETTINGTYPE_STRING:
                    _typedValue = _stringValue;
                    break;
                case SettingTypeEnum.SETTINGTYPE_INTEGER:
                    _typedValue = Convert.ToInt32(_stringValue); 
                    break;
                case SettingTypeEnum.SETTINGTYPE_DOUBLE:
                    _typedValue = Convert.ToDouble(_stringValue); 
                    break;
                case SettingTypeEnum.SETTINGTYPE_BOOLEAN:
                    _typedValue = Convert.ToBoolean(_stringValue); 
                    break;
                case SettingTypeEnum.SETTINGTYPE_DATETIME:
                    _typedValue = Convert.ToDateTime(_stringValue); 
                    break;
            }
        }

        void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            // The flag is set even when no handler is attached.
            _isDirty = true;
        }
    }

}
