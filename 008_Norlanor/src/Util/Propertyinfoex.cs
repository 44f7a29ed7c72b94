using System;
using System.Reflection;

namespace Norlanor.Util
{
    /// <summary>
    /// Wraps either a normal .NET property or a named extended attribute behind one get/set
    /// interface, chosen once in Create.
    /// </summary>
    public class PropertyInfoEx
    {
        private bool m_isExtendedAttribute;
        private PropertyInfo m_propertyInfo;
        private string m_extendedAttributeName;
        private Type m_propertyType;

        /// <summary>
        /// Matching ignores case and includes static properties, so "name" finds Name.
        /// </summary>
        private const BindingFlags PropertyLookup = BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance | BindingFlags.IgnoreCase;

        public Type PropertyType
        {
            get { return m_propertyType; }
        }

        private PropertyInfoEx()
        { }

        /// <summary>
        /// For an extended attribute the dataObject must be a supporter, as when Create examined
        /// it; otherwise the cast throws.
        /// </summary>
        public object GetProperty(object dataObject)
        {
            return m_isExtendedAttribute
                    ? ((IExtendedAttributeSupporter)dataObject).GetExtendedAttribute(m_extendedAttributeName)
                    : PropertyOf(dataObject).GetValue(dataObject, null);
        }

        /// <summary>
        /// Chains are cached by their root's type, so a value further along may be of another
        /// subclass than the one Create examined; that object's own property of the name is used.
        /// </summary>
        private PropertyInfo PropertyOf(object dataObject)
        {
            if (m_propertyInfo.DeclaringType.IsInstanceOfType(dataObject))
                return m_propertyInfo;
            return dataObject.GetType().GetProperty(m_propertyInfo.Name, PropertyLookup);
        }

        /// <summary>
        /// Returns false only for a read-only .NET property; extended attributes are always
        /// reported as set.
        /// </summary>
        public bool SetProperty(object dataObject, object value)
        {
            bool success = true;
            if (m_isExtendedAttribute)
                ((IExtendedAttributeSupporter)dataObject).SetExtendedAttribute(m_extendedAttributeName, value);
            else if (m_propertyInfo.CanWrite)
                PropertyOf(dataObject).SetValue(dataObject, value, null);
            else
                success = false;
            return success;
        }

        public static PropertyInfoEx Create(object dataObject, string propertyName)
        {
            bool success = false;
            PropertyInfoEx pe = new PropertyInfoEx();
            PropertyInfo pi = dataObject.GetType().GetProperty(propertyName, PropertyLookup);
            if (pi != null)
            {   // the value is a regular .Net property in the instance dataObject
                pe.m_isExtendedAttribute = false;
                pe.m_propertyInfo = pi;
                pe.m_propertyType = pi.PropertyType;
                success = true;
            }
            else if (dataObject is IExtendedAttributeSupporter) // Not a regular property, so it could be an extended attribute
            {   // this is an ext_attr mechanism and its value is located within dataObject
                pe.m_isExtendedAttribute = true;
                pe.m_extendedAttributeName = propertyName;
                pe.m_propertyType = ((IExtendedAttributeSupporter)dataObject).GetExtendedAttributeType(propertyName);
                success = true;
            }

            if (success)
                return pe;

            return null;
        }
    }
}
