/*
 * Settings for mapped memory: protection modes and access rights, each given as explicit bit
 * values.
 */
using System;

namespace Brimeto.LandSurvey.Common
{
	/// <summary>
	/// With the Flags attribute, protection values can be OR-ed together, such as a page mode plus
	/// a section mode.
	/// </summary>
	[System.FlagsAttribute]
	public enum MapProtection : int
	{
		PageNone        = 0x00000000,
		PageReadOnly    = 0x00000002,
		PageReadWrite   = 0x00000004,
		PageWriteCopy   = 0x00000008,
		SecImage        = 0x01000000,
		SecReserve      = 0x04000000,
		SecCommit       = 0x08000000,
		SecNoCache      = 0x10000000
	}

	public enum MapAccess : int
	{
		FileMapCopy = 0x0001,
		FileMapWrite = 0x0002,
		FileMapRead = 0x0004,
		FileMapAllAccess = 0x001f
	}
}
