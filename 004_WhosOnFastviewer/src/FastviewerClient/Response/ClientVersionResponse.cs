/*
 * Holds a client version string and carries no status fields.
 */
using System;

namespace WhosOnFastviewer.FastviewerClient.Response
{
    public class ClientVersionResponse
    {
        public string Version { get; set; }
    }
}
