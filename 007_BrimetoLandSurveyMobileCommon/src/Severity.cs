/*
 * Severity levels, in this order; Persistent is the zero default value.
 */
namespace Brimeto.LandSurveyMobile.Common
{
	public enum Severity
	{
		Persistent,
		Error,
		Warning,
		Information,
		Debug
	}
}
