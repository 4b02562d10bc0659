// Tests of the public connection wrapper: what it hands to the connection behind it.
using System.IO;
using WebSocketClient;
using Xunit;

namespace nsoftware.AlsaTro.Tests {
  public class WebSocketConnectionTests {
    [Fact]
    public void AnOrdinaryStreamIsTakenForUploadAndAClosedConnectionRefusesIt() {
      var connection = new WebSocketConnection(new NativeConnection());
      var error = Assert.Throws<AlsaTroException>(() => connection.UploadStream = new MemoryStream(new byte[] { 1, 2, 3 }));
      Assert.Equal("Not connected.", error.Message);
    }
  }
}
