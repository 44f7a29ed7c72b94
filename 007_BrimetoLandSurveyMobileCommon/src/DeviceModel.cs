/*
 * Device models the application can tell apart. Undetermined is the zero value, so an unset field
 * reads as Undetermined.
 */
using PreEmptive.Dotfuscator.ObfuscationAttributes;

namespace Brimeto.LandSurveyMobile.Common
{
	[Obfuscation(Exclude = true)]
	public enum DeviceModel
	{
		Undetermined,
		Other, 
		Recon, TCU, TCU3, TSC2, TSC3, M3, S3CU, Nomad,	GeoExplorer, 
		Slate41G,
		// Emulator testing
		MobileEmulator,
		YumaTablet, Tablet71G, Desktop
	}
}
