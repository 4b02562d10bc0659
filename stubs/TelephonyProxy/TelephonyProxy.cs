// Stand-in for TelephonyProxy, which can't be had here: there is no phone system to reach, so the client's telephony code runs and nothing rings.
using System.Diagnostics;

namespace TelephonyProxy
{
    public delegate void CallEventHandler(string name, string number);

    public delegate void DisconnectEventHandler();

    /// <summary>
    /// Sends commands to the phone.
    /// </summary>
    public class Commander
    {
        /// <summary>
        /// Only notes the number: no phone is connected.
        /// </summary>
        public void Dial(string number)
        {
            Trace.WriteLine("TelephonyProxy stand-in: no phone system to dial " + number);
        }
    }

    /// <summary>
    /// Reports the phone's calls. With no phone system, none is ever raised.
    /// </summary>
    public class Listener
    {
#pragma warning disable CS0067 // nothing raises them here
        public event CallEventHandler Connect;

        public event DisconnectEventHandler Disconnect;

        public event CallEventHandler Offering;

        public event CallEventHandler Ringback;
#pragma warning restore CS0067
    }
}
