/*
 * Passes an error code and its description to an event handler, read-only to callers outside the
 * assembly.
 */
using System;

namespace nsoftware.AlsaTro {
    public class CertmgrErrorEventArgs : EventArgs {

        public int ErrorCode 
        {
            get { return _ErrorCode; }
        }
        internal int _ErrorCode = 0;

        public String Description 
        {
            get { return _Description; }
        }
        internal String _Description = null;


    	internal String Charset = null;

    }
    

}
