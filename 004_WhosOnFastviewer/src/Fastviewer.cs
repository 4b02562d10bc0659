using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using WhosOnFastviewer.FastviewerClient;
using WhosOnFastviewer.FastviewerClient.Response;
using WhosOnFastviewer.Model;

namespace WhosOnFastviewer
{
    public class Fastviewer
    {
        IFastviewerRPC _fastviewer;
        string _licenseNumber;
        string _licensePassword;
        bool _macClient;
        string _operatorName;
        string _serverAddress;

        /// <summary>
        /// One token per started session, keyed by session ID. Entries are not removed here.
        /// </summary>
        ConcurrentDictionary<string, CancellationTokenSource> cancellationDictionary = new ConcurrentDictionary<string, CancellationTokenSource>();
        ConcurrentDictionary<string, FastviewerStatus> statusDictionary = new ConcurrentDictionary<string, FastviewerStatus>();

        /// <summary>
        /// The interval at which the library checks to see if the session has finished in milliseconds.
        /// Default value is 15000.
        /// </summary>
        public int SessionFinishCheckInterval { get; set; } = 15000;

        /// <summary>
        /// The interval at which the library checks to see if the session has started in milliseconds.
        /// Default value is 5000.
        /// </summary>
        public int SessionStartCheckInterval { get; set; } = 5000;

        /// <summary>
        /// The amount of time to wait for a master to connect to a session before time out.
        /// Default value is 5 minutes.
        /// </summary>
        public TimeSpan SessionTimeout { get; set; } = new TimeSpan(0, 5, 0);

        public Fastviewer(string serverAddress, string licenseNumber, string licensePassword, string operatorName, bool macClient)
        {
            _serverAddress = serverAddress;
            _licenseNumber = licenseNumber;
            _licensePassword = licensePassword;
            _operatorName = operatorName;
            _macClient = macClient;

            _fastviewer = CookComputing.XmlRpc.XmlRpcProxyGen.Create<IFastviewerRPC>();
            // No separator is added, so serverAddress should not end with a slash.
            _fastviewer.Url = _serverAddress + "/xmlrpcsecure";
            // This runs an XML-RPC call at construction, so an unreachable server makes the
            // constructor throw.
            ClientVersion = _fastviewer.GetClientVersion();
        }

        #region Events
        /// <summary>
        /// Triggered when an error occurs within the Fastviewer library.
        /// </summary>
        public event EventHandler<FastviewerStatusEventArgs> Error;

        /// <summary>
        /// Triggered when a session ends.
        /// </summary>
        public event EventHandler<FastviewerStatusEventArgs> SessionFinished;

        /// <summary>
        /// Triggered when both the master and client have successfully connected to the session.
        /// </summary>
        public event EventHandler<FastviewerStatusEventArgs> SessionStarted;
        #endregion

        /// <summary>
        /// The version of the installed Fastviewer client.
        /// </summary>
        public string ClientVersion { get; set; }

        /// <summary>
        /// Check the status of a running Fastviewer session.
        /// </summary>
        /// <param name="sessionID">The session ID of the session.</param>
        /// <returns>The status of the Fastviewer session.</returns>
        public FastviewerStatus GetStatus(string sessionID)
        {
            try
            {
                // Status queries get a 5000 ms timeout, and the proxy is set back to 15000 ms
                // after a successful query.
                _fastviewer.Timeout = 5000;
                SessionStatusResponse response = _fastviewer.GetSessionStatus(sessionID);
                // Only server state 1 counts as running. Every other state reads as not running.
                FastviewerStatus status = new FastviewerStatus()
                {
                    Running = response.State == 1,
                    SessionStart = response.SessionStart,
                    SessionEnd = response.SessionEnd,
                    StatusMessage = response.StatusMsg,
                    StatusCode = response.GetStatusCode()
                };
                _fastviewer.Timeout = 15000;
                return status;
            }
            catch (Exception ex)
            {
                // Failures are returned as LibraryError with Running false rather than thrown, so
                // callers such as MonitorSession keep going.
                return new FastviewerStatus() { Running = false, StatusCode = StatusCode.LibraryError, StatusMessage = ex.ToString() };
            }
        }

        /// <summary>
        /// Create a new Fastviewer remote control session and send invites to master and client.
        /// </summary>
        /// <param name="chatUID">The unique chat key used to identify the visitor.</param>
        /// <param name="visitorName">The name of the visitor.</param>
        /// <param name="meeting">True if a meeting type session, otherwise false.</param>
        /// <returns>The response containing any connection details or error messages.</returns>
        public FastviewerConnection StartSession(string chatUID, string visitorName, bool meeting = false, bool visitorMac = false)
        {
            CreateSessionResponse session;
            AddParticipantResponse master, client;
            try
            {
                // The session window runs from now to now plus SessionTimeout, by default 5
                // minutes. Type 2 is a meeting and 1 is remote control.
                session = _fastviewer.CreateSession(_licenseNumber, DateTime.UtcNow, DateTime.UtcNow.Add(SessionTimeout), string.Empty, "WhosOn Remote Control", "WhosOn Remote Control Session", meeting ? 2 : 1, false, string.Empty, string.Empty, string.Empty, false, _licensePassword);

                if (session.GetStatusCode() != StatusCode.Success)
                {
                    return new FastviewerConnection() { Success = false, StatusMessage = session.StatusMsg, StatusCode = session.GetStatusCode() };
                }

                // Role 0 adds the master, and the call below with role 1 adds the client. The
                // master must succeed before the client is added.
                master = _fastviewer.AddParticipant(session.SessionID, 0, _operatorName, string.Empty, string.Empty, string.Empty, string.Empty, chatUID);
                if (master.GetStatusCode() != StatusCode.Success)
                {
                    return FastviewerConnection.ConnectionError(master.GetStatusCode(), "Add master participant failed: " + master.StatusMsg);
                }

                client = _fastviewer.AddParticipant(session.SessionID, 1, visitorName, string.Empty, string.Empty, string.Empty, string.Empty, chatUID);
                if (client.GetStatusCode() != StatusCode.Success)
                {
                    return FastviewerConnection.ConnectionError(client.GetStatusCode(), "Add client participant failed: " + client.StatusMsg);
                }
            }
            catch (Exception ex)
            {
                return FastviewerConnection.ConnectionError(StatusCode.LibraryError, ex.ToString());
            }

            CancellationTokenSource cancellationToken = new CancellationTokenSource();
            // Only the first token stored for a session ID is kept, and StopSession cancels that
            // one.
            cancellationDictionary.TryAdd(session.SessionID, cancellationToken);

            // Both tasks share one token, so a single Cancel in StopSession ends the polling loop
            // and the timeout wait.
            Task.Run(() => MonitorSession(session.SessionID, cancellationToken.Token));
            Task.Run(() => TimeoutUnstartedSession(session.SessionID, cancellationToken.Token, SessionTimeout));

            // For Mac users the download link is rewritten from ".exe" to ".app.zip". The web link
            // is left unchanged.
            return new FastviewerConnection()
            {
                ClientURL = visitorMac ? client.UserURL.Replace(".exe", ".app.zip") : client.UserURL,
                MasterURL = _macClient ? master.UserURL.Replace(".exe", ".app.zip") : master.UserURL,
                SessionID = session.SessionID,
                WebClientURL = client.WebURL,
                Success = true,
                StatusCode = session.GetStatusCode(),
                StatusMessage = session.StatusMsg
            };
        }

        /// <summary>
        /// Stops a session so it cannot be reused and clients cannot join.
        /// </summary>
        /// <param name="sessionID">The session to delete</param>
        /// <returns>A response containing a successfully deleted boolean or error message.</returns>
        public FastviewerGenericResponse StopSession(string sessionID)
        {
            try
            {
                DeleteSessionResponse result = _fastviewer.DeleteSession(sessionID);
                FastviewerGenericResponse response = new FastviewerGenericResponse();
                if (result.GetStatusCode() == StatusCode.Success)
                {
                    response.Success = true;
                }

                // The indexer throws for an ID this instance has no token for. The catch below
                // then returns LibraryError, although DeleteSession has already been called.
                cancellationDictionary[sessionID]?.Cancel();

                response.StatusCode = result.GetStatusCode();
                response.StatusMessage = result.StatusMsg;

                // InvalidSessionID is treated as already finished, so deleting a session the
                // server no longer knows still raises SessionFinished.
                if (response.StatusCode == StatusCode.Success || response.StatusCode == StatusCode.InvalidSessionID)
                {
                    OnSessionFinished(new FastviewerStatusEventArgs()
                    {
                        Status = new FastviewerStatus() { Running = false }
                    });
                }

                return response;
            }
            catch (Exception ex)
            {
                return new FastviewerGenericResponse() { Success = false, StatusCode = StatusCode.LibraryError, StatusMessage = ex.ToString() };
            }
        }

        protected void MonitorSession(string sessionId, CancellationToken token)
        {
            while (!token.IsCancellationRequested)
            {
                // The loop polls every 5000 ms by default while the session is not running and
                // switches to 15000 ms once it is.
                var checkInterval = SessionStartCheckInterval;
                try
                {
                    FastviewerStatus status = GetStatus(sessionId);
                    if (status.Running)
                    {
                        checkInterval = SessionFinishCheckInterval;
                    }

                    if (status.StatusCode == StatusCode.Success)
                    {
                        // Events fire only when the running flag differs from a stored status. The
                        // first successful poll just records it, so a session already running at
                        // that poll raises no SessionStarted.
                        if (statusDictionary.ContainsKey(sessionId) && statusDictionary[sessionId].Running != status.Running)
                        {
                            if (status.Running)
                            {
                                OnSessionStarted(new FastviewerStatusEventArgs()
                                {
                                    Status = status
                                });
                            }
                            else
                            {
                                OnSessionFinished(new FastviewerStatusEventArgs()
                                {
                                    Status = status
                                });
                                // The loop stops after the finish is reported, and the token is
                                // cancelled so the timeout wait ends too. The status entry stays
                                // in statusDictionary.
                                CancellationTokenSource sessionCts;
                                if (cancellationDictionary.TryGetValue(sessionId, out sessionCts))
                                {
                                    sessionCts.Cancel();
                                }
                                break;
                            }
                        }
                        // An existing entry is updated in place, so the instance stored first
                        // keeps being the one held for this session.
                        statusDictionary.AddOrUpdate(sessionId, status, (key, existingVal) => { existingVal.Running = status.Running;
                            existingVal.SessionStart = status.SessionStart;
                            existingVal.SessionEnd = status.SessionEnd;
                            existingVal.StatusCode = status.StatusCode;
                            existingVal.StatusMessage = status.StatusMessage;
                            return existingVal;
                        });
                        
                    }
                    else
                    {
                        OnError(new FastviewerStatusEventArgs()
                        {
                            Status = status
                        });
                    }
                }
                catch (Exception ex)
                {
                    OnError(new FastviewerStatusEventArgs()
                    {
                        Status = new FastviewerStatus() { StatusCode = StatusCode.LibraryError, StatusMessage = ex.ToString() }
                    });
                }
                // Waiting on the token's handle returns as soon as the token is cancelled, so
                // StopSession ends the loop without waiting out the interval.
                token.WaitHandle.WaitOne(checkInterval);
            }
        }

        protected virtual void OnError(FastviewerStatusEventArgs e)
        {
            Error?.Invoke(this, e);
        }

        protected virtual void OnSessionFinished(FastviewerStatusEventArgs e)
        {
            SessionFinished?.Invoke(this, e);
        }

        protected virtual void OnSessionStarted(FastviewerStatusEventArgs e)
        {
            SessionStarted?.Invoke(this, e);
        }

        protected void TimeoutUnstartedSession(string sessionId, CancellationToken token, TimeSpan waitFor)
        {
            token.WaitHandle.WaitOne(waitFor);
            // A failed status check also reports Running false, so it counts as not started and
            // the session is stopped too.
            if (!token.IsCancellationRequested && !GetStatus(sessionId).Running)
            {
                OnError(new FastviewerStatusEventArgs()
                {
                    Status = new FastviewerStatus() { StatusCode = StatusCode.TimeoutWaitingForMaster, StatusMessage = "Timed out waiting for master after waiting for " + waitFor.ToString() }
                });
                // Stopping cancels the token, which ends the monitor loop and raises
                // SessionFinished.
                StopSession(sessionId);
            }
        }

    }
}
