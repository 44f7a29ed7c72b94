/*
 * Lists the kinds of value a setting can hold. Each XmlEnum attribute maps a member to the short
 * name that is written to and read from XML.
 */
using System;
using System.Xml.Serialization;

namespace Norlanor.Configuration.Generic
{
    public enum DataTypeEnum
    {
        [XmlEnum("String")]
        SETTINGTYPE_STRING,
        [XmlEnum("Integer")]
        SETTINGTYPE_INTEGER,
        [XmlEnum("Double")]
        SETTINGTYPE_DOUBLE,
        [XmlEnum("Boolean")]
        SETTINGTYPE_BOOLEAN,
        [XmlEnum("DateTime")]
        SETTINGTYPE_DATETIME,
        [XmlEnum("Encrypted")]
        SETTINGTYPE_ENCRYPTED
    }
}
