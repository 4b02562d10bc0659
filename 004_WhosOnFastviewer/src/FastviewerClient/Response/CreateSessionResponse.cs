/*
 * Holds the CreateSession reply, whose SessionID later calls take, plus the status.
 */
namespace WhosOnFastviewer.FastviewerClient.Response
{
    public struct CreateSessionResponse : IFastviewerStruct
    {
        public string SessionID { get; set; }
        public int StatusCode { get; set; }
        public string StatusMsg { get; set; }
    }
}
