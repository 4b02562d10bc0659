using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace nsoftware.AlsaTro {
	/// <summary>
	///   The exception that is thrown when an error occurs within an AlsaTro component.
	/// </summary>
	[Serializable()]
	public class AlsaTroException : System.SystemException {
		
		/// <summary>
		/// Stays -1 unless a native error supplied a code or serialized data restored one.
		/// </summary>
		int code = -1;

		// Constructors
		/// <summary>
		///   Creates a new instance of AlsaTroException.
		/// </summary>
		public AlsaTroException() : base() {}

		/// <summary>
		///   Creates a new instance of AlsaTroException using the specified error description.
		/// </summary>
		/// <param name="msg">A message describing the error that occurred.</param>
		public AlsaTroException(string msg) : this(msg, null) {}

		// This constructor is used internally by the class to create 
		// a new instance of AlsaTroException object based on the raw error.
		internal AlsaTroException(WebSocketClient.NativeException e) : this(e.GetMessageText(), e) {}

		/// <summary>
		///   Creates a new instance of AlsaTroException using the specified error description and inner exception.
		/// </summary>
		/// <param name="msg">A message describing the error that occurred.</param>
		/// <param name="e">An inner exception that caused this exception to be thrown.</param>
		public AlsaTroException(string msg, System.Exception e) : base(msg, GetOriginalException(e)) {
			// The code is read from the native error passed in, not from the unwrapped inner
			// exception, which may no longer be native.
			if (e != null && e is WebSocketClient.NativeException)
				code = ((WebSocketClient.NativeException)e).GetCode();
		}

		static Exception GetOriginalException(Exception e) {
			// Strips every layer of native wrapping, so InnerException holds only the first
			// non-native cause, or null when the chain is all native.
			while (e != null && e is WebSocketClient.NativeException)
				e = e.InnerException;
			return e;
		}
		
		// Protected Constructor
		/// <summary>
		///   Creates a new instance of AlsaTroException using the specified serialization information and streaming context.
		/// </summary>
		/// <param name="si">A SerializationInfo object containing the serialization information to be used to create the new instance of AlsaTroException.</param>
		/// <param name="sc">A StreamingContext structure containing the streaming context to be used to create the new instance of AlsaTroException.</param>
		protected AlsaTroException(SerializationInfo si, StreamingContext sc) : base(si, sc) {
			// Assumes the data was written by GetObjectData below; if the "code" entry is missing,
			// deserialization throws.
			code = (int)si.GetValue("code", typeof(int));
		}

		// Public Properties
		/// <value>Returns the error code associated with this exception.</value>
		public int Code { get { return code; } }

		// Public Methods
		/// <summary>
		///   Populates an existing SerializationInfo object with all the required data for the AlsaTroException.
		/// </summary>
		/// <param name="info">A preexisting SerializationInfo object to be populated with the required data for the AlsaTroException object.</param>
		/// <param name="context">An existing StreamingContext object to be populated with the required data for the AlsaTroException object.</param>
		[System.Security.SecurityCritical]
		override public void GetObjectData(SerializationInfo info, StreamingContext context) {
			// The base data must be written as well, or the message and inner exception are lost
			// when the object is rebuilt.
			base.GetObjectData(info, context);
			// This key must match the one read by the serialization constructor.
			info.AddValue("code", code);
		}
	}
}
