/*
 * Six event argument classes carry the data for websocket server events: connect, disconnect,
 * error, log, ready-to-send and SSL status. Each one exposes read-only public properties backed by
 * internal fields. Code in the same assembly fills in the fields, and handlers can only read them.
 * Every class has a ConnectionId that tells which connection the event is about.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace nsoftware.AlsaTro {
public class WebsocketserverConnectedEventArgs : System.EventArgs {
    /// <summary>
    /// There is no setter, so the value can only be set through the internal _ConnectionId field.
    /// </summary>
    public string ConnectionId {
      get {
		    return _ConnectionId;
      }
    }

	internal string Charset = null;
	internal string _ConnectionId = Convert.ToString(null);
}
public class WebsocketserverDisconnectedEventArgs : System.EventArgs {
    public string ConnectionId {
      get {
		    return _ConnectionId;
      }
    }

    public int StatusCode {
      get {
		    return _StatusCode;
      }
    }

    public string Description {
      get {
		    return _Description;
      }
    }

	internal string Charset = null;
	internal string _ConnectionId = Convert.ToString(null);
	/// <summary>
	/// Convert.ToInt32(null) returns 0, so StatusCode reads 0 until the raising code assigns a
	/// value.
	/// </summary>
	internal int _StatusCode = Convert.ToInt32(null);
	internal string _Description = Convert.ToString(null);
}
public class WebsocketserverErrorEventArgs : System.EventArgs {
    public string ConnectionId {
      get {
		    return _ConnectionId;
      }
    }

    public int ErrorCode {
      get {
		    return _ErrorCode;
      }
    }

    public string Description {
      get {
		    return _Description;
      }
    }

	internal string Charset = null;
	internal string _ConnectionId = Convert.ToString(null);
	/// <summary>
	/// ErrorCode also starts at 0, because Convert.ToInt32(null) returns 0.
	/// </summary>
	internal int _ErrorCode = Convert.ToInt32(null);
	internal string _Description = Convert.ToString(null);
}
public class WebsocketserverLogEventArgs : System.EventArgs {
    public string ConnectionId {
      get {
		    return _ConnectionId;
      }
    }

    public int LogLevel {
      get {
		    return _LogLevel;
      }
    }

    public string Message {
      get {
		    return _Message;
      }
    }

    public string LogType {
      get {
		    return _LogType;
      }
    }

	internal string Charset = null;
	internal string _ConnectionId = Convert.ToString(null);
	/// <summary>
	/// LogLevel starts at 0 for the same reason, until the code that raises the event sets it.
	/// </summary>
	internal int _LogLevel = Convert.ToInt32(null);
	internal string _Message = Convert.ToString(null);
	internal string _LogType = Convert.ToString(null);
}
public class WebsocketserverReadyToSendEventArgs : System.EventArgs {
    public string ConnectionId {
      get {
		    return _ConnectionId;
      }
    }

	internal string Charset = null;
	internal string _ConnectionId = Convert.ToString(null);
}
public class WebsocketserverSSLStatusEventArgs : System.EventArgs {
    public string ConnectionId {
      get {
		    return _ConnectionId;
      }
    }

    public string Message {
      get {
		    return _Message;
      }
    }

	internal string Charset = null;
	internal string _ConnectionId = Convert.ToString(null);
	internal string _Message = Convert.ToString(null);
}
}
