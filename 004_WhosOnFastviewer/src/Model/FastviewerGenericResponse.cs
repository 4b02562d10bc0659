/*
 * Carries a success flag, message and StatusCode for operations that return no other data.
 */
namespace WhosOnFastviewer.Model
{
    public class FastviewerGenericResponse
    {
        public bool Success { get; set; }
        public string StatusMessage { get; set; }
        public FastviewerClient.StatusCode StatusCode { get; set; }
    }
}
