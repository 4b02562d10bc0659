/*
 * Holds the AddParticipant reply: the participant's URLs and ID, plus the server's status code and
 * message.
 */
namespace WhosOnFastviewer.FastviewerClient.Response
{
    public struct AddParticipantResponse : IFastviewerStruct
    {
        public string UserURL { get; set; }
        public string UserID { get; set; }
        public string WebURL { get; set; }
        public int StatusCode { get; set; }
        public string StatusMsg { get; set; }
    }
}
