namespace Brimeto.LandSurveyMobile.Common
{
	/// <summary>
	/// Used to store current screen size.
	/// </summary>
	public enum ScreenSize
	{
		/// <summary>
		/// Info not available.
		/// </summary>
		NotSet,
		/// <summary>
		/// Screen height between 320 and 479.
		/// </summary>
		_320x240,
		/// <summary>
		/// Screen height between 480 and 599.
		/// </summary>
		_640x480,
		/// <summary>
		/// Screen height between 600 and 768.
		/// </summary>
		_480x800,
		/// <summary>
		/// Screen height greater than 768.
		/// </summary>
		_1024x600
	}
}
