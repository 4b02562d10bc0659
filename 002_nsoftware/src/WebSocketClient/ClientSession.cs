/*
 * Forwards a session's received data, status lines and termination to an optional IFrameWriter,
 * with data and flushing sent only while tw is null. Connect and Disconnect call BufferWriter.x,
 * with atv in swapped argument positions, whenever h or atn is nonzero. HandleRequest handles the
 * "UseConnection" and "AcceptData" options itself and passes all others to the base.
 */
using WebSocketClient;


namespace WebSocketClient {
	internal class ClientSession : SessionBase {
    private IFrameWriter src;

    /// <summary>
    /// A writer that is not an IFrameWriter leaves src null, so the three forwarding methods do
    /// nothing.
    /// </summary>
    internal ClientSession(object writer, object owner) : base(owner) {
      if (writer is IFrameWriter) {
        src = (IFrameWriter) writer;
      }
    }

    protected override string GetLabel() {
      return "";
    }

    protected override void Connect() {
      base.Connect();
      if (h != 0 || atn != 0) {
      BufferWriter.x(null, atv, ref ato, h, ref atp, atn);
      }
    }

    protected override void Disconnect() {
      if (h != 0 || atn != 0) {
      BufferWriter.x(atv, null, ref ato, h, ref atp, atn);
      }
      base.Disconnect();
    }

    protected internal override string HandleRequest(OptionReader request) {
      bool matched = !request.F("UseConnection");

      // When F() is false, the value from request.j() is passed on and "" is returned; otherwise
      // the current value is returned as a string.
      if (!matched) {
        matched = request.F();

        if(!matched) {
          l(request.j());
          return "";
        }

        return "" + vt();
      }

      matched = !request.F("AcceptData");

      if (!matched) {
        matched = request.F();

        if(!matched) {
          Yg(request.j());
          return "";
        }

        return "" + vM();
      }

      return base.HandleRequest(request);
    }

    public override void ReceiveData(byte[] data, string text, int length) {
      if (src != null && tw == null) {
        src.WriteData(data, text, length);
      }
    }

    public override void ReportStatus(int code, string message) {
      if (src != null) {
        src.WriteLine(code, message);
      }
    }

    public override void Terminate() {
      if (src != null && tw == null) {
        src.Flush();
      }
    }
	}
}
