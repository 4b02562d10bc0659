/*
 * Defines a sealed NativeException subtype that hands its error code and message to the base
 * constructor.
 */
using nsoftware.AlsaTro;

namespace WebSocketClient {
    internal sealed class NamedItem : NativeException {
        public NamedItem(int code, string message) : base(code, message) 
        { }
    }
}
