/*
 * Declares the remote Fastviewer XML-RPC calls as a proxy interface for the XML-RPC.NET library,
 * with each method sent under its own name. Sessions start with CreateSession or CreateSession2.
 * The SessionID in their reply is then passed to GetSessionStatus, AddParticipant and
 * DeleteSession. Most replies are structs that carry StatusCode and StatusMsg.
 */
using CookComputing.XmlRpc;
using System;
using WhosOnFastviewer.FastviewerClient.Response;

namespace WhosOnFastviewer.FastviewerClient
{
    /// <summary>
    /// This endpoint is only the proxy's default, and the Url property from IXmlRpcProxy can point
    /// it elsewhere at runtime.
    /// </summary>
    [XmlRpcUrl("https://cobrowse1.whoson.com:5100/xmlrpcsecure")]
    public interface IFastviewerRPC : IXmlRpcProxy
    {
        /// <summary>
        /// This call returns a bare string, so there is no status code to check.
        /// </summary>
        [XmlRpcMethod]
        string GetClientVersion();

        /// <summary>
        /// Arguments are sent by position, so their order must match the server's parameter list.
        /// </summary>
        [XmlRpcMethod]
        CreateSessionResponse CreateSession(
            string LicenseNr,
            DateTime ValidFrom,
            DateTime ValidTo,
            string Password,
            string Theme,
            string Description,
            int Product,
            bool AutoRecord,
            string AutoRecordFile,
            string CustomerValue,
            string ServerPustOut,
            bool GrantAccess,
            string LicensePassword);

        /// <summary>
        /// This takes the same arguments as CreateSession and adds LicenseProfile as the last one.
        /// </summary>
        [XmlRpcMethod]
        CreateSessionResponse CreateSession2(
            string LicenseNr,
            DateTime ValidFrom,
            DateTime ValidTo,
            string Password,
            string Theme,
            string Description,
            int Product,
            bool AutoRecord,
            string AutoRecordFile,
            string CustomerValue,
            string ServerPustOut,
            bool GrantAccess,
            string LicensePassword,
            string LicenseProfile);

        [XmlRpcMethod]
        SessionStatusResponse GetSessionStatus(string SessionID);

        [XmlRpcMethod]
        DeleteSessionResponse DeleteSession(string SessionID);

        /// <summary>
        /// Role is validated by the server, and an invalid value comes back as InvalidType.
        /// </summary>
        [XmlRpcMethod]
        AddParticipantResponse AddParticipant(
            string SessionID,
            int Role,
            string UserName,
            string TelephoneNo,
            string TelephonePIN,
            string eMail,
            string CustomerValue,
            string ExternalID);
    }
}
