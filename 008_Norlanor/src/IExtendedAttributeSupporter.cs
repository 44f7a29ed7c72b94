/*
 * Contract for objects with a GUID identity and keyed extra attributes, queryable for support and
 * value type.
 */
using System;

namespace Norlanor
{
    public interface IExtendedAttributeSupporter
    {
        Guid EASGUID { get; set; }

        object GetExtendedAttribute(string key);

        void SetExtendedAttribute(string key, object value);

        Type GetExtendedAttributeType(string key);

        bool SupportsExtendedAttribute(string key);
    }
}
