/*
 * Holds the GetSessionStatus reply: the session's state, recording flag, start and end times,
 * participants, and presence flags, plus the server's status code and message.
 */
using CookComputing.XmlRpc;
using System;

namespace WhosOnFastviewer.FastviewerClient.Response
{
    public struct SessionStatusResponse : IFastviewerStruct
    {
        public int State { get; set; }
        public int Recording { get; set; }
        public DateTime SessionStart { get; set; }
        public DateTime SessionEnd { get; set; }
        public String[] ParticipantList { get; set; }
        public bool TelcoRunning { get; set; }
        /// <summary>
        /// With MappingAction.Ignore, the struct still maps when the reply leaves out this member,
        /// and the property stays null. Without it, mapping would fail.
        /// </summary>
        [XmlRpcMissingMapping(MappingAction.Ignore)]
        public string ShowingUser { get; set; }
        [XmlRpcMissingMapping(MappingAction.Ignore)]
        public string ControllingUser { get; set; }
        public bool IsWebClientPresent { get; set; }
        public int StatusCode { get; set; }
        public string StatusMsg { get; set; }
}
}
