/*
 * Holds the DeleteSession reply, which has only a status code and message.
 */
namespace WhosOnFastviewer.FastviewerClient.Response
{
    public struct DeleteSessionResponse : IFastviewerStruct
    {
        public int StatusCode { get; set; }
        public string StatusMsg { get; set; }
    }
}
