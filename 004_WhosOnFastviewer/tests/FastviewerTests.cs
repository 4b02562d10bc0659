// Tests of Fastviewer against the remote-session stand-in, started in-process on a free loopback port.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using CookComputing.XmlRpc;
using RemoteSessionServer;
using WhosOnFastviewer.FastviewerClient;
using WhosOnFastviewer.Model;
using Xunit;

namespace WhosOnFastviewer.Tests
{
    /// <summary>
    /// xUnit builds a new instance for each test and disposes it afterwards, so each test gets its
    /// own listener, and its Sessions holds only the sessions that test started.
    /// </summary>
    public class FastviewerTests : IDisposable
    {
        const string Licence = "LIC-1";
        const string Password = "secret";
        static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);
        readonly RemoteSessionListener _server;

        public FastviewerTests()
        {
            // The listener accepts the same licence and password that Connect passes by default,
            // and reports "1.2.3" as the client version that Connect_ReadsClientVersion expects.
            _server = new RemoteSessionListener(FreePort(), Licence, Password, "1.2.3");
            _server.Start();
        }

        public void Dispose()
        {
            _server.Dispose();
        }

        static int FreePort()
        {
            // Port 0 lets the operating system choose an unused port; the probe is stopped again
            // so the listener or a test can use that number.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        // Short intervals; the long timeout is cut where a test needs it.
        Fastviewer Connect(string password = Password, bool macClient = false)
        {
            // With check intervals of 50 the polling tests stay short, and the 30-second timeout
            // is the span GetStatus_NewSessionNotRunning_UnknownIDInvalid checks between
            // SessionStart and SessionEnd.
            return new Fastviewer(_server.Address, Licence, password, "Operator", macClient)
            {
                SessionStartCheckInterval = 50,
                SessionFinishCheckInterval = 50,
                SessionTimeout = TimeSpan.FromSeconds(30)
            };
        }

        [Fact]
        public void Connect_ReadsClientVersion()
        {
            Assert.Equal("1.2.3", Connect().ClientVersion);
        }

        [Fact]
        public void Connect_NoServerListening_Throws()
        {
            // Nothing listens on a port just freed by FreePort, so the constructor's own request
            // to the server fails with a WebException.
            Assert.Throws<WebException>(() => new Fastviewer("http://127.0.0.1:" + FreePort(), Licence, Password, "Operator", false));
        }

        [Fact]
        public void StartSession_ReturnsLinks_MacVisitorGetsTheAppZip()
        {
            Fastviewer fastviewer = Connect();
            // Only the visitor is on a Mac here, so the client link ends in the app zip while the
            // master link keeps client.exe, because macClient defaults to false.
            FastviewerConnection connection = fastviewer.StartSession("chat-1", "Visitor", visitorMac: true);

            Assert.True(connection.Success);
            Assert.EndsWith("/0/client.exe", connection.MasterURL);
            Assert.EndsWith("/1/client.app.zip", connection.ClientURL);
            Assert.StartsWith(_server.Address + "/web/", connection.WebClientURL);
            RemoteSession session = _server.Sessions[connection.SessionID];
            Assert.Equal("Operator", session.Participants[0]);
            Assert.Equal("Visitor", session.Participants[1]);
            fastviewer.StopSession(connection.SessionID);
        }

        [Fact]
        public void StartSession_RefusedLicence_ReportsTheServersCode()
        {
            // A refused licence does not throw: StartSession returns Success false and carries the
            // status code the server sent.
            FastviewerConnection connection = Connect(password: "wrong").StartSession("chat-1", "Visitor");

            Assert.False(connection.Success);
            Assert.Equal(StatusCode.InvalidLicenseInfo, connection.StatusCode);
        }

        [Fact]
        public void GetStatus_NewSessionNotRunning_UnknownIDInvalid()
        {
            Fastviewer fastviewer = Connect();
            string id = fastviewer.StartSession("chat-1", "Visitor").SessionID;

            FastviewerStatus status = fastviewer.GetStatus(id);
            Assert.Equal(StatusCode.Success, status.StatusCode);
            Assert.False(status.Running);
            Assert.Equal(TimeSpan.FromSeconds(30), status.SessionEnd - status.SessionStart);
            Assert.Equal(StatusCode.InvalidSessionID, fastviewer.GetStatus("no-such-session").StatusCode);
            fastviewer.StopSession(id);
        }

        [Fact]
        public void Session_JoinedThenEnded_RaisesStartedThenFinished()
        {
            Fastviewer fastviewer = Connect();
            // At 2 seconds, the sleep at the end of the test still outlasts the timeout without
            // slowing the run much.
            fastviewer.SessionTimeout = TimeSpan.FromSeconds(2);
            var started = new ManualResetEvent(false);
            var finished = new ManualResetEvent(false);
            // The handlers run off the test thread, so the count uses Interlocked and the test
            // waits on the reset events.
            int finishes = 0;
            StatusCode? error = null;
            fastviewer.SessionStarted += (sender, e) => started.Set();
            fastviewer.SessionFinished += (sender, e) => { Interlocked.Increment(ref finishes); finished.Set(); };
            fastviewer.Error += (sender, e) => error = e.Status.StatusCode;
            FastviewerConnection connection = fastviewer.StartSession("chat-1", "Visitor");
            // The first poll only records the state, so the master joins after it; that alone starts the session.
            Assert.True(SpinWait.SpinUntil(() => _server.Sessions[connection.SessionID].StatusQueries > 0, Wait));

            // Fetching the master link is what makes the listener count the master as joined.
            using (var web = new WebClient())
                web.DownloadData(connection.MasterURL);
            Assert.True(started.WaitOne(Wait));
            // WaitOne(0) checks at once that joining alone did not also raise SessionFinished.
            Assert.False(finished.WaitOne(0));

            // Ended elsewhere: the monitor notices on its next poll.
            IFastviewerRPC rpc = XmlRpcProxyGen.Create<IFastviewerRPC>();
            rpc.Url = _server.Address + "/xmlrpcsecure";
            rpc.DeleteSession(connection.SessionID);
            Assert.True(finished.WaitOne(Wait));

            // The finish also ends the wait for the timeout: past it, no timeout error and no second finish.
            Thread.Sleep(fastviewer.SessionTimeout);
            Assert.Null(error);
            // A single finish here shows the timeout wait did not raise a second SessionFinished
            // after the deletion was seen.
            Assert.Equal(1, finishes);
        }

        [Fact]
        public void StopSession_DeletesTheSession_AndRaisesFinished()
        {
            Fastviewer fastviewer = Connect();
            int finished = 0;
            fastviewer.SessionFinished += (sender, e) => Interlocked.Increment(ref finished);
            string id = fastviewer.StartSession("chat-1", "Visitor").SessionID;

            Assert.True(fastviewer.StopSession(id).Success);
            // The count is already 1 when StopSession returns, so SessionFinished is raised before
            // StopSession returns.
            Assert.Equal(1, finished);
            // The deleted session is still in Sessions; only its State changes.
            Assert.Equal(2, _server.Sessions[id].State);
        }

        [Fact]
        public void Session_NobodyJoins_TimesOutAndIsStopped()
        {
            Fastviewer fastviewer = Connect();
            // No one fetches the master link in this test, so the 300 ms timeout runs out while
            // the session waits for the master.
            fastviewer.SessionTimeout = TimeSpan.FromMilliseconds(300);
            StatusCode? error = null;
            var finished = new ManualResetEvent(false);
            fastviewer.Error += (sender, e) => error = e.Status.StatusCode;
            fastviewer.SessionFinished += (sender, e) => finished.Set();
            string id = fastviewer.StartSession("chat-1", "Visitor").SessionID;

            Assert.True(finished.WaitOne(Wait));
            // The timeout comes through the Error event rather than an exception, and the session
            // is still stopped, with the same State 2 that StopSession leaves.
            Assert.Equal(StatusCode.TimeoutWaitingForMaster, error);
            Assert.Equal(2, _server.Sessions[id].State);
        }
    }
}
