/*
 * Describes one key to an event handler: container name, key type, algorithm identifier and key
 * length. The internal fields are set within the assembly, and callers outside it only read them.
 */
using System;

namespace nsoftware.AlsaTro {
    public class CertmgrKeyListEventArgs : EventArgs {

        public String KeyContainer 
        {
            get { return _KeyContainer; }
        }
        internal String _KeyContainer = null;

        public int KeyType 
        {
            get { return _KeyType; }
        }
        internal int _KeyType = 0;

        public String AlgId 
        {
            get { return _AlgId; }
        }
        internal String _AlgId = null;

        public int KeyLen 
        {
            get { return _KeyLen; }
        }
        internal int _KeyLen = 0;


    	internal String Charset = null;

    }
    

}
