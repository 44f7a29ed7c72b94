/*
 * Alert urgency levels; NoAlert is the zero default value.
 */
namespace Brimeto.LandSurveyMobile.Common
{
	public enum AlertUrgency
    {
		NoAlert,
		Critical,
		Warning,
		Information
	}
}
