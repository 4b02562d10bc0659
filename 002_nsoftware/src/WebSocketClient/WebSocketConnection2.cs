/*
 * Implements the client side of a WebSocket connection over ClientBase's HTTP layer: it writes the
 * upgrade request headers, checks the server's 101 handshake reply, frames outgoing text, binary
 * and streamed data, and parses incoming frames. ConnectionState drives everything: 3 is closed, 0
 * is the handshake in progress, 1 is open, 2 is closing. SetConnection walks these states for both
 * connect and graceful close, and ProcessReceivedData routes bytes differently per state. Outgoing
 * frames pass through WriteFrame, which first drains sendQueue and then uses the isWriting flag
 * under the ty lock so only one writer emits a frame at a time. Received data and lifecycle
 * changes are reported to the owner when it implements IHttpEvents.
 */
namespace WebSocketClient {
  using System;

  internal class WebSocketConnection2 : ClientBase {
    /// <summary>
    /// Set only when the owner implements IHttpEvents; every On... handler checks it for null, so
    /// without it events are dropped silently.
    /// </summary>
    private IHttpEvents eventSink = null;
    /// <summary>
    /// 3 closed, 0 handshaking, 1 open, 2 closing; a new instance starts closed.
    /// </summary>
    protected internal int ConnectionState = 3;
    /// <summary>
    /// 0 lets SendFrame choose text or binary per payload, 1 forces text, 2 binary; any other value
    /// is used as the opcode itself.
    /// </summary>
    private int messageType = 0;

    private string origin = "";

    private string subProtocol = "";
    /// <summary>
    /// Largest payload per fragment in SendFrame, and the chunk size read per frame in SendStream.
    /// </summary>
    private int maxFrameSize = 131072;
    private WebSocketFrame incomingFrame = new WebSocketFrame();
    private ByteBuffer receiveBuffer = new ByteBuffer();
    /// <summary>
    /// Payload of the last pong received; Ping compares it with its own payload to know when the
    /// reply has arrived.
    /// </summary>
    private byte[] pongPayload = IConnectionInfo.ti;
    /// <summary>
    /// True while WriteFrame emits a frame, so a second writer keeps calling Ch() until it clears.
    /// </summary>
    private bool isWriting = false;
    /// <summary>
    /// Code and reason passed to OnDisconnected; filled from the DisconnectStatus settings when we
    /// close, or from the peer's close payload.
    /// </summary>
    private int closeStatusCode = 1000;
    private string closeStatusDescription = WebSocketFrame.g(1000);
    /// <summary>
    /// -1 means no caller-chosen close code, so SetConnection sends 1000.
    /// </summary>
    private int disconnectStatusCode = -1;
    private string disconnectStatusDescription = "";
    /// <summary>
    /// Random key sent in the upgrade request; ValidateHandshake derives the expected
    /// Sec-WebSocket-Accept value from it.
    /// </summary>
    private string webSocketKey = "";
    private UploadSource dataSink = null;
    /// <summary>
    /// When true, frames whose V() is false are parsed but not delivered.
    /// </summary>
    private bool bufferMessage = false;
    private int transferredBytes = 0;
    /// <summary>
    /// Seconds used as a temporary timeout while waiting for the server's close reply, only when no
    /// timeout is otherwise set.
    /// </summary>
    private int disconnectTimeout = 60;
    /// <summary>
    /// Holds bytes the socket layer did not take; WriteFrame and OnReadyToSend drain it before new
    /// data goes out.
    /// </summary>
    private FrameQueue sendQueue = new FrameQueue();
    /// <summary>
    /// MessageLength setting: when positive, SendFrame cuts data into messages of this many bytes,
    /// with messageBytesSent carrying progress across calls.
    /// </summary>
    private int messageLength = 0;
    private int messageBytesSent = 0;
    public WebSocketConnection2(object owner, object context) : base(owner, context) {
      if (owner is IHttpEvents) {
        eventSink = (IHttpEvents)owner;
      }

      // Resets the connection fields to their defaults; Reset runs it again after the base reset.
      InitializeState();

    }
    private void InitializeState() {
      ConnectionState = 3;
      messageType = 0;

      origin = "";

      subProtocol = "";
      maxFrameSize = 131072;
      this.incomingFrame.g();
      receiveBuffer.j();
      isWriting = false;
      this.closeStatusCode = 1000;
      closeStatusDescription = WebSocketFrame.g(1000);
      disconnectStatusCode = -1;
      disconnectStatusDescription = "";
      webSocketKey = "";
      dataSink = null;
      bufferMessage = false;
      transferredBytes = 0;
      disconnectTimeout = 60;
      messageLength = 0;
      messageBytesSent = 0;
      sf(1);
      R(true);
      B = Dy = "WS";
      this.DM = "WSS";
      R(true);
    }
    /// <summary>
    /// During the handshake (state 0) only jU() decides; otherwise the state must also be 1, so a
    /// closing connection reports false.
    /// </summary>
    public bool IsConnected() {
      if (ConnectionState == 0) {
        return jU();
      } else {

        return jU() && ConnectionState == 1;
      }
    }
    /// <summary>
    /// true connects and runs the handshake synchronously; false performs a graceful close that
    /// always ends in state 3 through the outer finally.
    /// </summary>
    public void SetConnection(bool connect) {
      int statusCode;
      string statusText;
      int previousTimeout;
      bool useDisconnectTimeout;
      bool skip = !connect;

      // 1. We're trying to connect
      if (!skip) {
        skip = !(ConnectionState == 1);
        if (!skip) {
          throw new NativeException(104, "Already connected. If you want to reconnect, close the current connection first.");
        }

        // 1.1 - 2. Create a connection to the server and send an upgrade request
        transferredBytes = 0;
        // State 0 makes ProcessReceivedData hand bytes to the base HTTP layer while the handshake
        // reply is read.
        ConnectionState = 0;
        sf(1);
        R(true);
        AT(1);

        // 1.3. Wait for a response to the upgrade request (and check that it is valid)
        statusCode = eC.e(Av(gN()));
        statusText = Af(gN());
        // Anything but 101 leaves the connection closed (state 3) with only a status event and no
        // exception.
        skip = !(statusCode == 101);
        if (!skip) {
          // A 101 reply with bad headers sends a 1002 close frame and leaves state 2, in which
          // Disconnect skips sending another close and only waits for the reply.
          skip = ValidateHandshake();
          if (!skip) {
            statusCode = 1002;
            statusText = WebSocketFrame.g(1002);
            OnError(4003, "Invalid handshake packet.");

            OnConnectionStatus("Websocket connection broken.", statusCode, statusText, "");
            WriteFrame(WebSocketFrame.d(13, statusCode, statusText, true));
            ConnectionState = 2;
          } else {
            this.q(false, (long)jh());

            OnConnectionStatus("Websocket connection complete.", 0, "OK", "");

            // State becomes 1 only after OnConnected fires; the following call then parses any
            // frame bytes that were kept in receiveBuffer during the handshake.
            OnConnected(0, "OK");
            // 1.4. Handshake complete: Notify application that the connection is complete and ready to send/receive messages
            ConnectionState = 1;

            // 1.5. If there is any data remaining in the packet, send it to the application as message
            ProcessReceivedData(IConnectionInfo.ti, false);


            dH(true);
            // Flushes anything queued, then tells the owner it may send.
            OnReadyToSend();
          }
          //Connect Complete. Fire ReadyToSend
        } else {
          ConnectionState = 3;
          OnConnectionStatus("Websocket connection broken.", statusCode, statusText, "");
        }
      } else {
        try {
          // 2. We wish to close the connection (graceful close)

          // 2.1 Stop sending any further data, and wait for any currently buffered data to be sent
          while (jU() && ConnectionState == 0) {
            this.Ch();
          }

          if (ConnectionState == 1) {

            // 2.2 Connection no longer connected, but not fully closed. Send a close message.
            ConnectionState = 2;

            // 2.3 We may have been told to close the connection due to an error, in which case we need to respect that error (otherwise, assume a normal exit)
            this.closeStatusCode = disconnectStatusCode > -1 ? disconnectStatusCode : 1000;
            // The caller's DisconnectStatusCode and DisconnectStatusDescription are used once and
            // then cleared; code 4000 with an empty description sends 4000 with
            // WebSocketFrame.g(4000) as the reason.
            closeStatusDescription = IsEmpty(disconnectStatusDescription) ? WebSocketFrame.g(this.closeStatusCode) : disconnectStatusDescription;
            disconnectStatusCode = -1;
            disconnectStatusDescription = "";

            try {
              WriteFrame(WebSocketFrame.d(13, this.closeStatusCode, closeStatusDescription, true));
            } catch (NativeException sendError) {
              // Send failures become error 4002 carrying the original message.
              throw new NativeException(4002, sendError.M());
            }
          }

          previousTimeout = ((ITimeout) this).F();
          // The disconnect timeout applies only when previousTimeout is 0 and DisconnectTimeout is
          // positive; the finally restores previousTimeout.
          useDisconnectTimeout = previousTimeout == 0 && disconnectTimeout > 0;
          skip = !useDisconnectTimeout;
          if (!skip) {
            rh(disconnectTimeout);
            Cn();
          }

          // 2.4 Now wait for confirmation from the client that the connection is closed
          try {
            // Loops until a close frame handled in ProcessReceivedData or OnClosing moves the
            // state to 3, or jU() turns false.
            while (jU() && ConnectionState == 2) {
              this.Ch();
              ((IConnectionInfo) this).u();
            }
          } finally {
            // 2.5 And finally, fully close the connection
            skip = !useDisconnectTimeout;
            if (!skip) {
              rh(previousTimeout);
            }
          }
        } finally {
          // Even on an exception the close path ends in state 3.
          ConnectionState = 3;
        }
      }
    }
    public int GetMessageType() {
      return messageType;
    }
    public void SetMessageType(int value) {
      messageType = value;
    }
    /// <summary>
    /// Every frame built for this data carries flags 5.
    /// </summary>
    public override void SendData(byte[] data, int offset, int count) {
      SendFrame(data, offset, count, 5);
    }
    /// <summary>
    /// Null or empty data is ignored without error; otherwise the connection must be open (state 1)
    /// or error 1117 is thrown.
    /// </summary>
    public void SendFrame(byte[] data, int offset, int count, int flags) {
      int opcode;
      WebSocketFrame frame;
      int chunkLength, remainingInMessage;
      byte[] frameBytes;
      bool lockTaken;
      bool flag = data != null && data.Length != 0;
      if (!flag) return;
      flag = ConnectionState == 1;
      if (!flag) {
        throw new NativeException(1117, "Action impossible while not connected.");
      }

      // Send the contents of a packet as a message, fragmenting parts of the message as required
      lockTaken = false;
      object lockObject = default;
      try {
        // ty is the lock shared with WriteFrame, SendStream and OnReadyToSend.
        System.Threading.Monitor.Enter(lockObject = ty, ref lockTaken);

        // First set the opcode
        opcode = 2;
        switch (messageType) {
        case 0:
          // Auto mode: opcode 1 (text) when WebSocketFrame.j accepts the bytes, else 2 (binary).
          flag = !WebSocketFrame.j(data, offset, count);
          if (!flag) {
            opcode = 1;
          } else {
            opcode = 2;
          }

          break;
        case 1:

          // Text
          opcode = 1;
          break;
        case 2:

          // Binary
          opcode = 2;
          break;
        default:

          // Leave Alone for sub-types
          opcode = messageType;
          break;
        }

        transferredBytes = 0;
        // A positive timeout sends the whole payload as one frame through WriteFrame; zero or less
        // takes the fragmenting path through the send queue.
        flag = ((ITimeout) this).F() <= 0;
        if (!flag) {
          // Just send the entire packet as-is
          frame = new WebSocketFrame(13, opcode, true, data, offset, count, maxFrameSize, flags);
          WriteFrame(frame);
          transferredBytes = count;
        } else {
          // Need to fragment. Create the first packet and send it
          do {
            // Get the number of bytes we can send in a single frame
            chunkLength = System.Math.Min(count, maxFrameSize);

            // Check for reserved data
            flag = messageLength <= messageBytesSent;
            // With MessageLength set, a chunk never crosses a message boundary: MessageLength 100
            // with 70 bytes already sent and a 50-byte call gives a 30-byte chunk, then a 20-byte
            // one.
            if (!flag) {
              remainingInMessage = messageLength - messageBytesSent;
              flag = remainingInMessage >= chunkLength;
              if (!flag) {
                chunkLength = remainingInMessage;
              }
            }

            // Generate the frame
            frame = new WebSocketFrame(13, messageBytesSent > 0 || (messageLength <= 0 && transferredBytes > 0) ? 0 : opcode, count <= chunkLength, data, transferredBytes + offset, chunkLength, -1, flags);
            transferredBytes += chunkLength;
            count -= chunkLength;

            // Add on reserved data
            flag = messageLength <= 0;
            // With MessageLength set, frame.D gets false except on the chunk that brings
            // messageBytesSent up to MessageLength, which also wraps the counter back to 0.
            if (!flag) {
              frame.D(false);
              messageBytesSent += chunkLength;
              flag = messageBytesSent < messageLength;
              if (!flag) {
                messageBytesSent %= messageLength;
                frame.D(true);
              }
            }

            frameBytes = frame.O();
            // Fragments skip WriteFrame and go straight to SendBuffered, which keeps anything the
            // socket cannot take in sendQueue.
            SendBuffered(frameBytes, 0, frameBytes.Length);
            // While there are more packets to send, generate continuation packets, and add in the data until the data runs out or we run out of space
            flag = count > 0;
          } while (flag);
          OnReadyToSend();
        }
      } finally {
        flag = !lockTaken;
        if (!flag) System.Threading.Monitor.Exit(lockObject);
      }
    }
    public string GetOrigin() {
      return origin;
    }
    public void SetOrigin(string value) {
      origin = value;
    }
    public string GetSubProtocol() {
      return subProtocol;
    }
    public void SetSubProtocol(string value) {
      subProtocol = value;
    }
    public int GetTransferredData() {
      return transferredBytes;
    }
    /// <summary>
    /// Stores the URL through AW, then runs the blocking handshake.
    /// </summary>
    public void Connect(string url) {
      s("Connecting to: " + url, "Info");

      this.AW(url);
      SetConnection(true);
    }
    public void Disconnect() {
      SetConnection(false);
    }
    /// <summary>
    /// Null or empty text does nothing; otherwise the text goes out as a single text frame (opcode
    /// 1).
    /// </summary>
    public void SendText(string text) {
      byte[] textBytes;
      bool flag = !IsEmpty(text);
      if (!flag) return;
      flag = ConnectionState == 1;
      if (!flag) {
        throw new NativeException(1117, "Action impossible while not connected.");
      }

      transferredBytes = 0;
      textBytes = CertificateTextHelper.nw(text);
      WriteFrame(new WebSocketFrame(13, 1, true, textBytes, 0, textBytes.Length, maxFrameSize));
      transferredBytes = textBytes.Length;
    }
    public void SetDataSink(UploadSource sink) {
      dataSink = sink;
    }
    /// <summary>
    /// Sends a 4-byte random payload with opcode 9, then calls Ch() until ProcessReceivedData
    /// stores a pong with the same bytes in pongPayload.
    /// </summary>
    public void Ping() {
      byte[] payload;
      bool flag = ConnectionState == 1;
      if (!flag) {
        throw new NativeException(1117, "Action impossible while not connected.");
      }

      payload = RandomSource.q(4);
      // Cleared first so a pong left from an earlier ping cannot end the wait.
      this.pongPayload = IConnectionInfo.ti;
      WriteFrame(new WebSocketFrame(13, 9, false, payload, 0, payload.Length, -1));
      while (!ByteBuffer.A(payload, this.pongPayload)) {
        this.Ch();
      }
    }
    public void Reset() {
      base.rE();
      InitializeState();
    }
    /// <summary>
    /// For each known name, option.F() being true returns the current value; otherwise a value is
    /// read from option and stored, and "" is returned. StatusLine, TransferredData and URL store
    /// nothing; unknown names go to the base class.
    /// </summary>
    protected internal override string GetSetting(OptionReader option) {
      bool flag = !option.F("StatusLine");
      if (!flag) {
        flag = !option.F();
        if (!flag) return gN();
      } else {
        flag = !option.F("TransferredData");
        if (!flag) {
          flag = !option.F();
          if (!flag) return CertificateTextHelper.DecodeUtf8(gZ());
        } else {
          flag = !option.F("MaxFrameSize");
          if (!flag) {
            flag = !option.F();
            if (!flag) return string.Concat((object) maxFrameSize);
            maxFrameSize = option.s();
          } else {
            flag = !option.F("DisconnectStatusCode");
            if (!flag) {
              flag = !option.F();
              if (!flag) return string.Concat((object) disconnectStatusCode);
              disconnectStatusCode = option.s();
            } else {
              flag = !option.F("DisconnectStatusDescription");
              if (!flag) {
                flag = !option.F();
                if (!flag) return disconnectStatusDescription;
                disconnectStatusDescription = option.O();
              } else {
                flag = !option.F("BufferMessage");
                if (!flag) {
                  flag = !option.F();
                  if (!flag) return string.Concat((object) bufferMessage);
                  bufferMessage = option.j();
                } else {
                  flag = !option.F("URL");
                  if (!flag) {
                    flag = !option.F();
                    if (!flag) return gy() ?? "";
                  } else {
                    flag = !option.F("DisconnectTimeout");
                    if (!flag) {
                      flag = !option.F();
                      if (!flag) {
                        return string.Concat((object) disconnectTimeout);
                      }
                      disconnectTimeout = option.s();
                    } else {
                      flag = !option.F("MessageLength");
                      if (!flag) {
                        flag = !option.F();
                        if (!flag) {
                          return string.Concat((object) messageLength);
                        }
                        // Setting MessageLength restarts the byte count within the current
                        // message.
                        messageLength = option.s();
                        messageBytesSent = 0;
                      } else {
                        return base.GetSetting(option);
                      }
                    }
                  }
                }
              }
            }
          }
        }
      }
      return "";
    }
    protected internal override void OnLayerReset() {
      base.OnLayerReset();
    }
    protected internal override void WriteUpgradeHeaders(HeaderWriter writer) {
      writer.U("Upgrade: websocket").U("\r\n");
      // Connection also carries Keep-Alive when base.y() is true.
      bool flag = !base.y();
      if (!flag) {
        writer.U("Connection: Upgrade,Keep-Alive").U("\r\n");
      } else {
        writer.U("Connection: Upgrade").U("\r\n");
      }

      // A new random 16-byte key per request, kept for ValidateHandshake.
      webSocketKey = CertificateTextHelper.D(RandomSource.q(16));
      writer.U("Sec-WebSocket-Key: " + webSocketKey).U("\r\n");
      writer.U(string.Concat((object) "Sec-WebSocket-Version: ", (object) 13)).U("\r\n");
      flag = IsEmpty(subProtocol);
      if (!flag) {
        writer.U("Sec-WebSocket-Protocol: " + subProtocol).U("\r\n");
      }

      // Origin is always sent, with the literal null when unset.
      writer.U("Origin: " + (IsEmpty(origin) ? "null" : origin)).U("\r\n");
    }
    /// <summary>
    /// In states 1 and 2 bytes are appended to receiveBuffer and parsed frame by frame; in state 0
    /// they go to the base HTTP parser, or stay in receiveBuffer when avq is 3. Exceptions are
    /// caught and passed to IConnectionInfo.I, wrapped in NativeException if needed.
    /// </summary>
    public override void ProcessReceivedData(byte[] data, bool endOfData) {
      int consumed;
      byte[] pingPayload, closePayload, payload;
      System.Exception error;

      try {
        int state = ConnectionState;
        bool flag;
        switch (state) {
        case 1:
        case 2:
          receiveBuffer.U(data);
          consumed = 0;
          do {
            // While there's stuff left to read in the stream, read a packet and hand off
            consumed = this.incomingFrame.D(receiveBuffer.D(), 0);
            receiveBuffer.v(0, consumed);
            flag = this.incomingFrame.V() || this.incomingFrame.M();
            if (!flag) {
              break;
            }

            flag = !this.incomingFrame.V() && bufferMessage;
            if (!flag) {
              // Only call this for complete packets or whenever we receive a control packet (if the option is set)
              state = this.incomingFrame.D();
              switch (state) {
              case 9: // Ping
                pingPayload = this.incomingFrame.F();
                // Pings are answered at once with a pong (opcode 10) echoing the payload.
                WriteFrame(new WebSocketFrame(13, 10, true, pingPayload, 0, pingPayload.Length, -1));
                break;
              case 8: // Close
                // In state 2 a close frame is the reply to our own close, so it is only reported;
                // otherwise it is the server's request, answered with a 1000 close.
                flag = !(ConnectionState == 2);
                if (!flag) {
                  // Handle the server's close response
                  this.OnDisconnected(this.closeStatusCode, closeStatusDescription);
                  ConnectionState = 3;
                  ((SocketConnectionBase) this).u(false, false);
                } else {
                  // Handle the client's close request
                  ConnectionState = 2;
                  this.closeStatusCode = 1000;
                  closeStatusDescription = WebSocketFrame.g(this.closeStatusCode);
                  closePayload = this.incomingFrame.F();

                  flag = closePayload == null || !(closePayload.Length > 0);
                  if (!flag) {
                    // The first two payload bytes are the status code and the rest the reason; an
                    // empty reason falls back to WebSocketFrame.g of that code.
                    this.closeStatusCode = (int) WebSocketFrame.C(closePayload, 0, 2);
                    closeStatusDescription = CertificateTextHelper.R(closePayload, 2, closePayload.Length - 2);
                    flag = !IsEmpty(closeStatusDescription);
                    if (!flag) {
                      closeStatusDescription = WebSocketFrame.g(this.closeStatusCode);
                    }
                  }

                  try {
                    // A failed reply is ignored; the disconnect is still reported and the state
                    // set to 3.
                    WriteFrame(WebSocketFrame.d(13, 1000, WebSocketFrame.g(1000), true));
                  } catch (System.Exception) {
                  } finally {
                    this.OnDisconnected(this.closeStatusCode, closeStatusDescription);
                    ConnectionState = 3;
                    ((SocketConnectionBase) this).u(false, false);
                  }
                }
                break;
              default: // Application Data and everything else
                payload = null;
                flag = !this.incomingFrame.V();
                if (!flag) {
                  payload = this.incomingFrame.F();
                } else {
                  payload = this.incomingFrame.X();
                }

                // Pong payloads are kept for Ping instead of going to the data sink; every frame
                // reaching here is still raised through OnDataIn.
                flag = this.incomingFrame.D() == 10;
                if (!flag) {
                  try {
                    flag = dataSink == null;
                    if (!flag) {
                      // Sink errors go to IConnectionInfo.I so the parse loop keeps running.
                      dataSink.Z(payload);
                    }
                  } catch (System.Exception sinkError) {
                    error = sinkError;
                    ((IConnectionInfo) this).I(error);
                  }
                } else {
                  this.pongPayload = CertificateTextHelper.K(payload);
                }

                OnDataIn(this.incomingFrame.D(), payload, this.incomingFrame.V());
                break;
              }

              flag = !this.incomingFrame.V();
              if (!flag) {
                this.incomingFrame.g();
              } else {
                this.incomingFrame.y();
              }
            }

            // Repeats while the last parse consumed bytes and some remain in the buffer.
            flag = consumed > 0 && receiveBuffer.K() > 0;
          } while (flag);
          break;
        case 0: // Handshaking/waiting
          flag = !(avq == 3);
          if (!flag) {
            receiveBuffer.U(data);
            flag = !endOfData;
            if (!flag) receiveBuffer.U(IConnectionInfo.tl);
          } else {
            base.ProcessReceivedData(data, endOfData);
          }
          break;
        default:
          base.ProcessReceivedData(data, endOfData);
          break;
        }
      } catch (System.Exception processingError) {
        error = processingError;
        ((IConnectionInfo) this).I(error is NativeException ? (NativeException) error : new NativeException(error));
      }
    }
    /// <summary>
    /// Reads the source in maxFrameSize chunks as one message: each frame is held until the next
    /// read, so only the last gets D(true) and earlier ones D(false); an empty source sends
    /// nothing.
    /// </summary>
    public override void SendStream(UploadSource source, bool closeStream) {
      object lockObject = default;
      byte[] chunk;
      int bytesRead;
      WebSocketFrame frame;
      int opcode;
      int frameLength = 0;
      bool lockTaken;
      System.IO.IOException readError;
      bool flag = ConnectionState == 1;
      if (!flag) {
        throw new NativeException(1117, "Action impossible while not connected.");
      }

      try {
        // (Aggregate) Send a single message from the stream
        flag = xj.rZ() || ((ITimeout) this).F() != 0;
        if (!flag) {
          throw new NativeException(702, "This operation cannot be performed in a non-blocking manner.");
        }

        chunk = new byte[maxFrameSize];
        bytesRead = -1;
        frame = null;

        // Initial Frame: Opcode, Masking. Reads the first chunk as well
        opcode = 2;
        // Unlike SendFrame, mode 0 always means binary here; mode 1 uses opcode 1 and other modes
        // keep 2.
        switch (messageType) {
        case 0: // Binary
        case 2:
          opcode = 2;
          break;
        case 1: // Text/Sub-Types
          opcode = messageType;
          break;
        default:
          break;
        }

        transferredBytes = 0;
        while ((bytesRead = source.o(chunk, 0, chunk.Length)) > 0) {
          lockTaken = false;
          try {
            System.Threading.Monitor.Enter(lockObject = ty, ref lockTaken);

            flag = frame == null;
            if (!flag) {
              frame.D(false);
              WriteFrame(frame);
              transferredBytes += frameLength;
            }

            // Initial frame
            frame = new WebSocketFrame(13, opcode, true, chunk, 0, bytesRead, -1);
            frameLength = bytesRead;
            // Frames after the first carry opcode 0 (continuation).
            opcode = 0;
          } finally {
            flag = !lockTaken;
            if (!flag) System.Threading.Monitor.Exit(lockObject);
          }
        }

        // Final Frame, Masking
        flag = frame == null;
        if (!flag) {
          frame.D(true);
          WriteFrame(frame);
          transferredBytes += frameLength;
        }
      } catch (System.IO.IOException ioError) {
        readError = ioError;
        throw new NativeException(305, string.Concat("Cannot read from stream: ", NativeException.b(readError)));
      } finally {
        try {
          flag = !closeStream || source == null;
          // The source is closed only when closeStream is true, even after a failure.
          if (!flag) source.L();
        } catch (System.IO.IOException closeError) {
          readError = closeError;
        }
      }
    }
    public override void OnLog(int logLevel, string message, string logType) {
      if (eventSink != null) {
        eventSink.FireLog(logLevel, message, logType);
      }
    }
    /// <summary>
    /// Appends the bytes to sendQueue and tries to send the whole queue through base.SendData,
    /// clearing it on success. On code 135 (would block) a positive jN() is passed to sendQueue.mT,
    /// and the exception is rethrown either way.
    /// </summary>
    private void SendBuffered(byte[] data, int offset, int count) {
      byte[] pending;
      int bytesSent;
      bool flag = data == null || !(count > 0);
      if (!flag) {
        sendQueue.q(CertificateTextHelper.O(data, offset, count));
      }

      flag = sendQueue.C() <= 0;
      if (!flag) {
        try {
          pending = sendQueue.u();
          base.SendData(pending, 0, pending.Length);
          sendQueue.g();
        } catch (NativeException sendError) {
          flag = !(sendError.j() == 135);
          if (!flag) // would block
          {
            bytesSent = jN();
            flag = bytesSent <= 0;
            if (!flag) {
              sendQueue.mT(bytesSent);
            }
          }
          throw sendError;
        }
      }
    }
    /// <summary>
    /// Returns false unless Upgrade contains "websocket", Connection contains "upgrade" (both
    /// case-insensitive), and Sec-WebSocket-Accept contains the value derived from webSocketKey.
    /// </summary>
    private bool ValidateHandshake() {
      ON header = pk.y(axz, "Upgrade");
      string value;
      byte[] expected;
      bool flag = !(header == null);
      if (!flag) return false; else {
        value = header.g().ToLower();
        flag = value.IndexOf("websocket") >= 0;
        if (!flag) return false;

        header = pk.y(axz, "Connection");
        flag = !(header == null);
        if (!flag) return false; else {
          value = header.g().ToLower();
          flag = value.IndexOf("upgrade") >= 0;
          if (!flag) return false;

          // The key is joined with the fixed GUID the WebSocket protocol defines, passed through
          // CertificateTextHelper.v(7, ...), and compared in its CertificateTextHelper.D form.
          expected = CertificateTextHelper.EncodeUtf8(webSocketKey + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11");
          expected = CertificateTextHelper.v(7, expected);

          header = pk.y(axz, "Sec-WebSocket-Accept");
          flag = !(header == null);
          if (!flag) return false; else {
            value = header.g().ToLower();
            flag = value.IndexOf(CertificateTextHelper.D(expected).ToLower()) >= 0;
            if (!flag) return false;

            header = pk.y(axz, "Sec-WebSocket-Protocol");
            flag = header == null;
            if (!flag) {
              value = header.g().ToLower();
              // Substring test: a request of "chat, superchat" accepts a reply of "chat", and that
              // reply then replaces subProtocol; any protocol reply fails when none was requested.
              flag = !IsEmpty(subProtocol) && !(subProtocol.ToLower().IndexOf(value) < 0);
              if (!flag) return false;
              subProtocol = header.g();
            }

            return true;
          }
        }
      }
    }
    /// <summary>
    /// Null frames are ignored. Queued bytes are flushed first, then isWriting is claimed under ty;
    /// the frame and frame.H(index) for each index below frame.q() are written with R(..., 1), each
    /// under the lock, and the finally releases isWriting even on error.
    /// </summary>
    private void WriteFrame(WebSocketFrame frame) {
      object lockObject = default;
      System.Exception error;
      string message;
      int index;
      bool extraLockTaken, firstLockTaken, writerLockTaken;
      bool flag = !(frame == null);
      if (!flag) return;
      flag = sendQueue.C() <= 0;
      if (!flag) {
        Cn();
        // Calls Ch() until jC() is true, then pushes what remains in the queue.
        while (!jC())
          this.Ch(); // flush any amount of buffered data.

        SendBuffered((byte[])null, 0, 0);
      }

      while (true) {
        writerLockTaken = false;
        try {
          System.Threading.Monitor.Enter(lockObject = ty, ref writerLockTaken);
          if (!isWriting) {
            isWriting = true; // lock out any other writers
            break;
          }
        } finally {
          flag = !writerLockTaken;
          if (!flag) System.Threading.Monitor.Exit(lockObject);
        }
        this.Ch(); // wait for any other thread to be done writing to the DB buffer
      }
      try {
        firstLockTaken = false;
        try {
          System.Threading.Monitor.Enter(lockObject = ty, ref firstLockTaken);

          try {
            R(frame.O(), 1);
          } catch (System.Exception sendError) {
            // A write error calls u(false, false) and is rethrown as error 4001.
            error = sendError;
            ((SocketConnectionBase) this).u(false, false);
            message = "Error sending packet: " + NativeException.b(error);
            throw new NativeException(error, 4001, message);
          }
        } finally {
          flag = !firstLockTaken;
          if (!flag) System.Threading.Monitor.Exit(lockObject);
        }
        // And send any more stuff
        index = 0;
        while (index < frame.q()) {
          extraLockTaken = false;
          try {
            System.Threading.Monitor.Enter(lockObject = ty, ref extraLockTaken);

            try {
              R(frame.H(index).O(), 1);
            } catch (System.Exception sendError) {
              error = sendError;
              ((SocketConnectionBase) this).u(false, false);
              message = "Error sending packet: " + NativeException.b(error);
              throw new NativeException(error, 4001, message);
            }
          } finally {
            flag = !extraLockTaken;
            if (!flag) System.Threading.Monitor.Exit(lockObject);
          }
          index++;
        }
      } finally {
        // And signal that we're done.
        isWriting = false;
      }
    }
#region Events
    public virtual void OnConnected(int statusCode, string description) {
      s("WebSocket Connection Complete", "Info");
      if (eventSink != null) {
        eventSink.FireConnected(statusCode, description);
      }
    }
    public override void OnConnectionStatus(string connectionEvent, int statusCode, string description, string extra) {
      if (eventSink != null) {
        eventSink.FireConnectionStatus(connectionEvent, statusCode, description);
      }
    }
    public virtual void OnDataIn(int dataFormat, byte[] text, bool endOfMessage) {
      if (eventSink != null) {
        eventSink.FireDataIn(dataFormat, text, endOfMessage);
      }
    }
    public virtual void OnDisconnected(int statusCode, string description) {
      OnConnectionStatus("Websocket disconnected.", statusCode, description, "");

      s(string.Concat("WebSocket Connection Closed: ", description), "Info");

      if (eventSink != null) {
        eventSink.FireDisconnected(statusCode, description);
      }
    }
    /// <summary>
    /// In state 2 the stored close code is reported; in states 0 or 1 code 1001 is reported; in
    /// state 3 nothing is. The state always ends at 3.
    /// </summary>
    public override void OnClosing(int statusCode, string description) {
      bool flag = !(ConnectionState == 2);
      if (!flag) {
        this.OnDisconnected(this.closeStatusCode, closeStatusDescription);
      } else {
        flag = ConnectionState == 3;
        if (!flag) {
          this.OnDisconnected(1001, WebSocketFrame.g(1001));
        }
      }

      ConnectionState = 3;
    }
    public override void OnError(int errorCode, string description) {
      if (eventSink != null) {
        eventSink.FireError(errorCode, description);
      }
    }
    public override void OnHeader(string field, string value) {
      if (eventSink != null) {
        eventSink.FireHeader(field, value);
      }
    }
    /// <summary>
    /// Only in state 1: flushes sendQueue under ty; if it still would block (code 135) it returns
    /// without notifying the owner, other errors are rethrown, otherwise FireReadyToSend is raised.
    /// </summary>
    public override void OnReadyToSend() {
      bool lockTaken;
      bool flag = ConnectionState == 1;
      object lockObject = default;
      if (!flag) {
      } else {
        lockTaken = false;
        try {
          System.Threading.Monitor.Enter(lockObject = ty, ref lockTaken);
          flag = sendQueue == null || !(sendQueue.C() > 0);
          if (!flag) {
            try {
              SendBuffered((byte[])null, 0, 0);
            } catch (NativeException sendError) {
              flag = !(sendError.j() == 135);
              if (!flag) {
                return;
              }
              throw sendError;
            }
          }

        } finally {
          flag = !lockTaken;
          if (!flag) System.Threading.Monitor.Exit(lockObject);
        }
        flag = eventSink == null;
        if (!flag) {
          eventSink.FireReadyToSend();
        }
      }
    }
    public override void OnRedirect(string location, bool[] accept) {
      if (eventSink != null) {
        eventSink.FireRedirect(location, accept);
      }
    }
    public override void OnSetCookie(string name, string value, string expires, string domain, string path, bool secure) {
      if (eventSink != null) {
        eventSink.FireSetCookie(name, value, expires, domain, path, secure);
      }
    }
#endregion
    /// <summary>
    /// Null and zero-length strings both count as empty.
    /// </summary>
    private static bool IsEmpty(string value) {
      return (object) value == null || !(value.Length > 0);
    }
  }
}
