namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Interface used between query and command
    /// </summary>
    public interface QueryCommand
    {
        /// <summary>
        /// Get or set the QueryResult instance to be used.
        /// </summary>
        QueryResult Result { get; set; }

        /// <summary>
        /// Starts the query processing.
        /// </summary>
        void Start();

    }
}
