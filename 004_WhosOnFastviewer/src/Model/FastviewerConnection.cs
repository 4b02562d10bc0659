/*
 * Carries the outcome of opening a Fastviewer session for callers: the master, client and web
 * client URLs, the SessionID, and the success flag with its status.
 */
namespace WhosOnFastviewer.Model
{
    public class FastviewerConnection
    {
        public string MasterURL { get; set; }
        public string ClientURL { get; set; }
        public string SessionID { get; set; }
        public string WebClientURL { get; set; }
        public bool Success { get; set; }
        public string StatusMessage { get; set; }
        public FastviewerClient.StatusCode StatusCode { get; set; }

        /// <summary>
        /// Builds a failed result with only the status fields set and Success false, so the URLs
        /// and SessionID stay null.
        /// </summary>
        public static FastviewerConnection ConnectionError(FastviewerClient.StatusCode statusCode, string errorMessage)
        {
            return new FastviewerConnection() { StatusCode = statusCode, StatusMessage = errorMessage, Success = false };
        }
    }
}
