namespace Brimeto.LandSurveyMobile.Common
{
	/// <summary>
	/// Enumeration used to represent result code from license data retrieval process.
	/// </summary>
	public enum LicenseRetrievalResult
	{
		/// <summary>
		/// Licence data successfully retrieved.
		/// </summary>
		ERROR_SUCCESS = 0,
		/// <summary>
		/// License transfer error: General failure
		/// </summary>
		ERROR_GEN_FAILURE = 31,
		/// <summary>
		/// The codes are fixed numbers, not a sequence. Casting a code that is not listed gives a
		/// value with no name.
		/// </summary>
		ERROR_CONNECTION_UNAVAIL = 1201,
		ERROR_COMM_FAILURE = 1820,
		/// <summary>
		/// License transfer success, but restart required
		/// </summary>
		ERROR_SUCCESS_RESTART_REQUIRED = 3011
	}
}
