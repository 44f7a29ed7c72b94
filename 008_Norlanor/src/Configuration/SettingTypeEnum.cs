/*
 * Lists the same six kinds of setting value. None has an XmlEnum name, so XML serialization uses
 * the member names as written.
 */
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    public enum SettingTypeEnum
    {
        SETTINGTYPE_STRING,
        SETTINGTYPE_INTEGER,
        SETTINGTYPE_DOUBLE,
        SETTINGTYPE_BOOLEAN,
        SETTINGTYPE_DATETIME,
        SETTINGTYPE_ENCRYPTED
    }



}
