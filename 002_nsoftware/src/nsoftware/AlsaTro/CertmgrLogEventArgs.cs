/*
 * Passes one log entry to an event handler: a level, the message text and a log type string.
 */
using System;

namespace nsoftware.AlsaTro {
    public class CertmgrLogEventArgs : EventArgs {

        public int LogLevel 
        {
            get { return _LogLevel; }
        }
        internal int _LogLevel = 0;

        public String Message 
        {
            get { return _Message; }
        }
        internal String _Message = null;

        public String LogType 
        {
            get { return _LogType; }
        }
        internal String _LogType = null;


    	internal String Charset = null;

    }
    

}
