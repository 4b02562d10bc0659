/*
 * Summarises a session as a running flag with start and end times and a status.
 * FastviewerStatusEventArgs carries one to event handlers.
 */
using System;

namespace WhosOnFastviewer.Model
{
    public class FastviewerStatus
    {

        public bool Running { get; set; }
        public DateTime SessionStart { get; set; }
        public DateTime SessionEnd { get; set; }
        public string StatusMessage { get; set; }
        public FastviewerClient.StatusCode StatusCode { get; set; }
    }

    public class FastviewerStatusEventArgs : EventArgs
    {
        public FastviewerStatus Status { get; set; }
    }
}
