/*
 * Carries one certificate's encoded bytes, subject, issuer, serial number and whether it has a
 * private key to an event handler. Callers outside the assembly can only read these values.
 */
using System;

namespace nsoftware.AlsaTro {
    public class CertmgrCertListEventArgs : EventArgs {

        public byte[] CertEncodedB 
        {
            get { return _CertEncodedB; }
        }
        internal byte[] _CertEncodedB = null;

        /// <summary>
        /// Rebuilt from the bytes with Charset on each access.
        /// </summary>
        public String CertEncoded 
        {
            get { return WebSocketClient.TextCodec.Decode(CertEncodedB, Charset); }
        }

        public String CertSubject 
        {
            get { return _CertSubject; }
        }
        internal String _CertSubject = null;

        public String CertIssuer 
        {
            get { return _CertIssuer; }
        }
        internal String _CertIssuer = null;

        public String CertSerialNumber 
        {
            get { return _CertSerialNumber; }
        }
        internal String _CertSerialNumber = null;

        public bool HasPrivateKey 
        {
            get { return _HasPrivateKey; }
        }
        internal bool _HasPrivateKey = false;


    	internal String Charset = null;

    }
    

}
