/*
 * Relays a WebSocket connection to a separate forwarding host. ForwardingConnection holds the
 * target host and port and creates a ForwardingEventHandler that carries the second socket. Bytes
 * from the WebSocket client enter through SendData and go to the forwarder. Bytes the forwarder
 * receives return through ForwardingEventHandler.OnData into SendToClient. Negotiate lets the
 * session's OnOpenRequestExtended handler replace the host and port that Connect passes to the
 * forwarder. Failures report codes 4201 to 4203 through the session and end the connection with
 * status 1011.
 */
using System;
using WebSocketClient;
using System.Net.Sockets;


namespace WebSocketClient
{
	internal sealed class ForwardingConnection : NativeConnection, ICloneable
	{
		/// <summary>
		/// Forwarding target, set by the constructor, possibly replaced in Negotiate, then read by
		/// Connect.
		/// </summary>
		private string host = "";
		private int port = 0;
		/// <summary>
		/// Its OnData, OnError and OnLog callbacks route back into this connection.
		/// </summary>
		private SocketConnectionBase forwarder = null;

		public ForwardingConnection(WebSocketSession isIn, Socket cur, String httpRequest, String forwardHost, int forwardPort)
		: base(isIn, cur, httpRequest)
		{
			host = forwardHost;
			port = forwardPort;
			forwarder = new ForwardingEventHandler(this, ty);
		}

		public string GetForwardHost()
		{
			return host;
		}

		public int GetForwardPort()
		{
			return port;
		}

		/// <summary>
		/// The same value goes to the base and to the forwarder.
		/// </summary>
		public override void SetTimeout(int errorCode)
		{ 
			base.SetTimeout(errorCode);
			forwarder.rh(errorCode);
		}

		/// <summary>
		/// Throws InvalidCastException unless the base session is an ExtendedWebSocketSession,
		/// which Connect, Negotiate and both data paths depend on.
		/// </summary>
		private ExtendedWebSocketSession GetSession()
		{
			return (ExtendedWebSocketSession)j;
		}

		public override void OnClosing(int errorCode, String description)
		{
			base.OnClosing(errorCode, description);

        		if (forwarder.jU())
				try
				{
					forwarder.u(false,false);
				}
				catch ( Exception eUnused )
				{
				}
			
		}

		/// <summary>
		/// The forwarder is configured before base.Connect, so the client side connects only if
		/// none of the forwarder calls throw; otherwise 4201 is reported and the connection closes
		/// with 1011.
		/// </summary>
		protected internal override void Connect()
		{ 
			try
			{
				forwarder.YS(host);
				forwarder.YI(port);
				forwarder.Yl(GetSession().jq());
				forwarder.rh(((WebSocketSessionBase)GetSession()).X());
				forwarder.u(true,true); 
				base.Connect();
			}
			catch (Exception eEx)
			{ 
				GetSession().OnError(w, 4201, "Unable to establish connection to forwarding host. " + ErrorMessage( eEx) );
				n(1011, "", false);
			}
		}

		/// <summary>
		/// One-element arrays act as by-reference outputs, so whatever the handler writes to
		/// cloneHost[0] and clonePort[0] becomes this.host and port. The host parameter is the
		/// request's host, not this.host.
		/// </summary>
		protected internal override void Negotiate(String httpMethod, String uri, String @version, String[] cookieNames, String host, String origin, int[] setCookieArrity, String[] setCookies)
		{
			String[] cloneHost = {this.host};
			int[] clonePort = {port};
			GetSession().OnOpenRequestExtended(w, httpMethod, uri, @version, cookieNames, host, origin, setCookieArrity, setCookies, cloneHost, clonePort);
			this.host = cloneHost[0];
			port = clonePort[0];
		}


		/// <summary>
		/// Client-to-forwarder path; the session sees the bytes with 0 as the third argument, while
		/// SendToClient uses 1.
		/// </summary>
		public override void SendData(int connectionId, byte[] data, bool isText)
		{
			GetSession().OnBinaryDataIn(w, data, 0);

			try {
				forwarder.dH(false);
				forwarder.R(data, 1);
			}
			catch ( Exception eEx ) {
				GetSession().OnError(w, 4203, "Send data to forwarding host failed. " + ErrorMessage( eEx ) );  
				n(1011, "", false);
			}
			finally
			{
				// Runs whether or not the write throws.
				forwarder.dH(true);
			}
		}


		/// <summary>
		/// Forwarder-to-client path, reached from ForwardingEventHandler.OnData; failures report
		/// 4202 and close with 1011.
		/// </summary>
		public void SendToClient(byte[] message, bool isText)
		{
			GetSession().OnBinaryDataIn(w, message, 1);

			try
			{
				dH(false);
				db(message);
			}
			catch (Exception eEx)
			{
				GetSession().OnError(w, 4202, "Send data to WebSocket client error. " + ErrorMessage(eEx));
				n(1011, "", false);
			}
			finally
			{
				dH(true);
			}
			
		}

		/// <summary>
		/// Closes with 1001 only when D() returns true; statusCode and description are not passed
		/// on.
		/// </summary>
		public void OnRemoteClose(int statusCode, String description)
		{
			if (D())
			{
				n(1001, "", false);
			}
		}

		/// <summary>
		/// Only Message is kept; inner exceptions are dropped.
		/// </summary>
		protected internal static String ErrorMessage( Exception eEx ) {
            return eEx.Message;
        }
	}

	/// <summary>
	/// Turns the forwarder's callbacks into calls on its owning ForwardingConnection.
	/// </summary>
	internal sealed class ForwardingEventHandler : SocketConnectionBase
	{
		private ForwardingConnection owner = null;

		public ForwardingEventHandler(ForwardingConnection isIn, object yb) : base(null, yb)
		{
			owner = isIn;
			Yd(false);
			dY(IConnectionInfo.ti);
		}

		public override void OnData(byte[] message, bool isText)
		{
			owner.SendToClient(message, isText);
		}

		public override void OnError(int statusCode, string description)
		{
			owner.OnRemoteClose(statusCode, description);
		}

		/// <summary>
		/// For example, code 5 with text "x" becomes "5: x" under code 4204.
		/// </summary>
		public override void OnLog(int errorCode, String description)
		{
			owner.m(4204, errorCode + ": " + description);
		}
	}
}
