/*
 * Flag bits for total station conditions, combined into one value and passed to status handlers.
 */
using System;

namespace Brimeto.LandSurveyMobile.Common
{
	public delegate void TotalStationStatusEventHandler(TotalStationStatusType	status);

	[Flags]
	public enum TotalStationStatusType
	{
		None					= 0,
		Connection	= 0x0001,
		Battery20		= 0x0002,
		Battery10	  = 0x0004,
		Level			  = 0x0008
	}
}
