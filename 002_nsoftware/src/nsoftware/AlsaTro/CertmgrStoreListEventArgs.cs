/*
 * Passes one certificate store name to an event handler.
 */
using System;

namespace nsoftware.AlsaTro {
    public class CertmgrStoreListEventArgs : EventArgs {

        public String CertStore 
        {
            get { return _CertStore; }
        }
        internal String _CertStore = null;


    	internal String Charset = null;

    }
    

}
