/*
 * States of a license file; Unknown is the zero default value.
 */
namespace Brimeto.LandSurveyMobile.Common
{
    public enum LicenseFileState
    {
		Unknown,
		Ok,
		ServiceFailure,
		Missing,
		InvalidSerial,
		Corrupt,
		Tampered
	}
}
