using System.Diagnostics.CodeAnalysis;

namespace WhosOnFastviewer.FastviewerClient
{
    /// <summary>
    /// Represents a status of an operation.
    /// </summary>
    /// <remarks>Excerpt from Whoson documentation:
    /// The return codes consist of a global structure that holds both a unique number, as well as a stringified version that can be used for debugging purposes.</remarks>
    /// <seealso href="http://www.whoson.com/support/fastviewer_server_development_api/#Retrun_Code_Definitions"/>
    public enum StatusCode
    {
        /// <summary>
        /// Everything went fine!
        /// </summary>
        NoError=0,
        /// <summary>
        /// Same as NoError; the name the calling code compares against.
        /// </summary>
        Success = 0,
        /// <summary>
        /// Usually means that something is either wrong with the License passed to createSession() call or the server is not valid (e.g. tampered with).
        /// </summary>
        UnknownError = 100,
        /// <summary>
        /// Value passed for Valid From parameter in createSession() is not valid.
        /// </summary>
        InvalidStartTime = 101,
        /// <summary>
        /// Value passed for Valid To parameter in createSession() is not valid
        /// </summary>
        InvalidDuration=102,
        /// <summary>
        /// Value passed for Description in createSession() is not valid.
        /// </summary>
        InvalidSubject=103,
        /// <summary>
        /// Value passed for Product in createSession() is not valid.
        /// </summary>
        InvalidConferenceType=104,
        /// <summary>
        /// This error is no longer used.
        /// </summary>
        InvalidNumberOfParticipants=105,
        /// <summary>
        /// Value passed as a session or user variable is not valid (too long?).
        /// </summary>
        InvalidValue=106,
        /// <summary>
        /// Value passed for Role in AddParticipant() is not valid.
        /// </summary>
        InvalidType=107,
        /// <summary>
        /// Value passed for SessionID (e.g. to GetSessionStatus()) is not valid.
        /// </summary>
        InvalidSessionID=108,
        /// <summary>
        /// Value passed for UserID (e.g. to GetSessionStatus()) is not valid.
        /// </summary>
        [SuppressMessage("Naming", "CA1720:Identifier contains type name", MessageId = "int", Justification = "Because that is what the Whoson documentation says")]
        InvalidUserID=109,
        /// <summary>
        /// License passed in createSession() indicated that the starting time is wrong, or the license has expired. 
        /// </summary>
        InvalidLicenseInfo=110,
        /// <summary>
        /// Something (unexpected) happened internally on the server whilst processing the request.
        /// </summary>
        InternalError=999,
        /// <summary>
        /// Something went wrong within the Fastviewer library.
        /// </summary>
        /// <remarks>LibraryError is not a return code from the Fastviewer server. Instead, it is our way of differentiating recoverable internal server errors (InternalError) from non-recoverable internal library errors.</remarks>
        LibraryError=10000,
        /// <summary>
        /// The plugin waited for a master to start for too long
        /// </summary>
        TimeoutWaitingForMaster=10001
    }
}
