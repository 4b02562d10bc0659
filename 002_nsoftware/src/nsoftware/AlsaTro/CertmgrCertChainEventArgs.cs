/*
 * Carries one certificate's encoded bytes, subject, issuer, serial number and two integer trust
 * values to an event handler. The fields are internal, so only code inside the assembly can fill
 * them, and callers only read.
 */
using System;

namespace nsoftware.AlsaTro {
    public class CertmgrCertChainEventArgs : EventArgs {

        public byte[] CertEncodedB 
        {
            get { return _CertEncodedB; }
        }
        internal byte[] _CertEncodedB = null;

        /// <summary>
        /// Decoded from CertEncodedB with Charset on every read.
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

        public int TrustStatus 
        {
            get { return _TrustStatus; }
        }
        internal int _TrustStatus = 0;

        public int TrustInfo 
        {
            get { return _TrustInfo; }
        }
        internal int _TrustInfo = 0;


    	internal String Charset = null;

    }
    

}
