/*
 * Keeps all monitoring state in static collections guarded by the single lock s_Lock: the
 * monitored objects, a ticket-to-object map, per-ticket walk positions and transaction statuses.
 * Most public calls first pass a session ticket through CheckTicket, which can renew the ticket's
 * activity time, then find the client by (id, type, application type) with a linear scan. Login
 * hands out random 64-bit tickets, and a heartbeat timer logs out silent web clients and tickets
 * left unused too long. Encoder calls move an encoder from a client's request through processing
 * and back to Ready, updating the transaction map and releasing the requester as they go. Events
 * are queued under a separate lock and drained into the event log by a background thread that a
 * watchdog timer restarts if it dies.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Security.Cryptography;
using System.Threading;
using EVVETIA.GEN.Tools;

namespace EVVETIA.GEN.Server.Tools
{
    /// <summary>
    /// The server's monitoring state, kept in the host process and reached through CMonitoringManager:
    /// session tickets (the server's and each client's), client heartbeats, the monitored objects with their
    /// statuses, the transactions clients ask card encoders to carry out, and the encoders' workflow.
    /// A client is one login of (client id, client type, Windows application type); the calls that name no
    /// application type mean eWinAppType.none. Each registered client is one monitored object.
    /// </summary>
    public static class MonitoringManager
    {
        /// <summary>
        /// One entry per (ClientID, ClientType, WinAppType), kept in s_Objects for the life of the
        /// process: logging out changes its statuses but nothing removes it, so ObjectID and walk
        /// indexes stay stable across logins.
        /// </summary>
        private class MonitoredObject
        {
            /// <summary>
            /// Taken from s_LastObjectID once, when the entry is first created; the first entry
            /// gets 1.
            /// </summary>
            public ulong ObjectID;
            public ulong ClientID;
            public EVVETIATools.eClientType ClientType;
            public EVVETIATools.eWinAppType WinAppType;
            public string Workstation = string.Empty;
            public string ClientName = string.Empty;
            /// <summary>
            /// Session id given at login; ClientSignalHeartbeat (when it is passed one) and
            /// Pause/ResumeHeartbeat must match it. Stored as empty rather than null.
            /// </summary>
            public string SessionID = string.Empty;
            /// <summary>
            /// Current ticket and its key in s_Tickets; after an automatic logout it stays in
            /// s_Tickets with TicketExpired set, after a logout asked for it is removed.
            /// </summary>
            public ulong SessionTicket;
            /// <summary>
            /// Set by an automatic logout so later calls with this ticket get SessionTicketExpired
            /// instead of a not-registered code; cleared by the next Login.
            /// </summary>
            public bool TicketExpired;
            /// <summary>
            /// ClientStatus tracks the session (LoggedIn, WaitingServiceResponse, NotAvailable,
            /// LoggedOut); ObjectStatus tracks what the object reports, such as an encoder's Ready,
            /// Busy or Faulty. IsLoggedIn reads ClientStatus only.
            /// </summary>
            public EVVETIATools.eClientStatus ClientStatus = EVVETIATools.eClientStatus.LoggedOut;
            public EVVETIATools.eObjStatus ObjectStatus = EVVETIATools.eObjStatus.LoggedOut;
            public DateTime LoginDateTime = DateTime.MinValue;
            public DateTime LogoutDateTime = DateTime.MinValue;
            /// <summary>
            /// LastActivity is renewed by each updating ticket check and ticket expiry counts from
            /// it; LastHeartbeat is only compared for web clients in CheckHeartbeats.
            /// </summary>
            public DateTime LastActivity;
            public DateTime LastHeartbeat;
            /// <summary>
            /// While true, CheckHeartbeats skips the silence check for this client, but ticket
            /// expiry still applies.
            /// </summary>
            public bool HeartbeatPaused;
            /// <summary>
            /// Set by ClientCloseRequest and cleared by ClientUnavailable or logout; while set,
            /// heartbeats answer Denied and ClearRequest leaves the client in
            /// WaitingServiceResponse.
            /// </summary>
            public bool CloseRequested;
            // the transaction this client asked for, or the one this encoder was asked to carry out
            public long TransID;
            /// <summary>
            /// True once the encoder reported taking up its request; decides whether an encoder
            /// logout marks the transaction failed (taken) or canceled (not taken), and whether
            /// Ready ends the request.
            /// </summary>
            public bool RequestTaken;
            public string ReqComputerName = string.Empty;
            public string RequesterName = string.Empty;
            /// <summary>
            /// The request is a cleaning cycle rather than a card transaction; GetEncoderStatus
            /// reports it as needing cleaning.
            /// </summary>
            public bool CleanEncoder;
            /// <summary>
            /// On an encoder: the client that asked, whose TransID and status ClearRequest resets
            /// when the request ends; null when no requester was found.
            /// </summary>
            public MonitoredObject Requester;
            /// <summary>
            /// Reported by the encoder through EncoderIsReadyToEncode and compared with
            /// s_NumberOfCyclesBeforeCleaning.
            /// </summary>
            public int CyclesSinceLastCleaning;

            /// <summary>
            /// Any status other than LoggedOut counts, so NotAvailable and WaitingServiceResponse
            /// clients stay logged in.
            /// </summary>
            public bool IsLoggedIn
            {
                get { return ClientStatus != EVVETIATools.eClientStatus.LoggedOut; }
            }
        }

        /// <summary>
        /// Heartbeat checker period: a web client is logged out up to 5 s after its timeout passes,
        /// e.g. with a 120 s timeout, between 120 and 125 s of silence.
        /// </summary>
        private const int HEARTBEAT_CHECK_PERIOD_MS = 5000;
        /// <summary>
        /// Watchdog period: a dead send thread is restarted within about 10 s.
        /// </summary>
        private const int WATCHDOG_PERIOD_MS = 10000;

        /// <summary>
        /// One lock for all client, ticket, walk and transaction state; the private helpers
        /// (CheckTicket, LogoutObject, ClearRequest, SetEncoderStatus, NotifyEvent) expect the
        /// caller to hold it.
        /// </summary>
        private static readonly object s_Lock = new object();
        /// <summary>
        /// Scanned linearly by FindClient; order is creation order, which is also the order of
        /// GetFirst/GetNext walks and GetMonObjectList rows.
        /// </summary>
        private static readonly List<MonitoredObject> s_Objects = new List<MonitoredObject>();
        /// <summary>
        /// Ticket to object. Holds live tickets plus those expired automatically; an entry leaves
        /// only on a logout asked for or a new login of the same client.
        /// </summary>
        private static readonly Dictionary<ulong, MonitoredObject> s_Tickets = new Dictionary<ulong, MonitoredObject>();
        /// <summary>
        /// Ticket to index into s_Objects for that ticket's GetFirst/GetNext walk; once an entry
        /// exists, CurrentObject describes the walked object instead of the ticket's own client.
        /// </summary>
        private static readonly Dictionary<ulong, int> s_WalkPositions = new Dictionary<ulong, int>();
        /// <summary>
        /// Transaction id to status; entries are added by ClientRequestEncoder and overwritten
        /// later, never removed. Id 0 is never a key.
        /// </summary>
        private static readonly Dictionary<long, EVVETIATools.eTransStatus> s_Transactions = new Dictionary<long, EVVETIATools.eTransStatus>();
        /// <summary>
        /// Source of the 8 random bytes behind each ticket.
        /// </summary>
        private static readonly RandomNumberGenerator s_TicketGenerator = RandomNumberGenerator.Create();
        /// <summary>
        /// Returned by GetTDateTime for the server ticket; taken when the class's static fields are
        /// initialised.
        /// </summary>
        private static readonly DateTime s_ServerStart = DateTime.Now;
        /// <summary>
        /// 0 until GetServerSessionTicket first runs; CheckTicket treats 0 as no server ticket.
        /// </summary>
        private static ulong s_ServerSessionTicket;
        private static ulong s_LastObjectID;

        private static LogMessages s_EventLog;
        private static bool s_ActiveSound;
        /// <summary>
        /// When false, NotifyEvent queues nothing, so the send thread has nothing to write; alarm
        /// sounds still play.
        /// </summary>
        private static bool s_NotifyMMClients;
        /// <summary>
        /// 120 s until SetWebClientHeartbeatTimeout changes it.
        /// </summary>
        private static int s_WebClientHeartbeatTimeoutSeconds = 120;
        private static int s_NumberOfCyclesBeforeCleaning;
        /// <summary>
        /// 30 min until SetTicketExpiryTimeMinutes changes it.
        /// </summary>
        private static int s_TicketExpiryTimeMinutes = 30;

        /// <summary>
        /// Event texts waiting for the send thread; guarded by its own lock so the send thread
        /// never takes s_Lock and writes to the event log outside both locks.
        /// </summary>
        private static readonly Queue<string> s_Events = new Queue<string>();
        /// <summary>
        /// Set by NotifyEvent and StopSendToSubscriberThread to wake the send thread before its 1 s
        /// wait ends.
        /// </summary>
        private static readonly AutoResetEvent s_EventSignal = new AutoResetEvent(false);
        private static Thread s_SendThread;
        /// <summary>
        /// Read by the send thread and the watchdog without a lock; volatile makes a stop visible
        /// to the loop at once.
        /// </summary>
        private static volatile bool s_SendThreadRun;
        private static Timer s_HeartbeatChecker;
        private static Timer s_SendThreadWatchdog;

        #region Settings
        public static void SetEventLog(LogMessages eventLog)
        {
            s_EventLog = eventLog;
        }

        public static void SetActiveSound(bool val)
        {
            s_ActiveSound = val;
        }

        /// <summary>
        /// Seconds without a heartbeat after which a web client is logged out automatically.
        /// </summary>
        public static void SetWebClientHeartbeatTimeout(int val)
        {
            // No range check: with 0 or a negative value any unpaused web client is logged out at
            // the next check.
            s_WebClientHeartbeatTimeoutSeconds = val;
        }

        public static void NotifyMMClientsOnEvent(bool val)
        {
            s_NotifyMMClients = val;
        }

        /// <summary>
        /// Card cycles an encoder may run before it must be cleaned (0: encoders are never asked to clean).
        /// </summary>
        public static void SetNumberOfCyclesBeforeCleaning(int val)
        {
            // Any value of 0 or less turns the cleaning check off, since IsCleaningDue needs a
            // positive limit.
            s_NumberOfCyclesBeforeCleaning = val;
        }

        /// <summary>
        /// Minutes a client ticket stays valid after its last use.
        /// </summary>
        public static void SetTicketExpiryTimeMinutes(int val)
        {
            // Takes effect at the next check of each ticket, tickets already given included.
            s_TicketExpiryTimeMinutes = val;
        }
        #endregion

        #region Events sent to the monitoring clients
        /// <summary>
        /// Starts the thread that sends the monitoring events to the monitoring clients, through the event log.
        /// </summary>
        public static void StartSendToSubscriberThread()
        {
            lock (s_Lock)
            {
                // The flag is set before the alive check so the watchdog treats the thread as
                // wanted from now on; a thread still alive is kept, not started twice.
                s_SendThreadRun = true;
                if (s_SendThread == null || !s_SendThread.IsAlive)
                {
                    s_SendThread = new Thread(SendToSubscriber);
                    // Background thread, so it does not keep the process running at shutdown.
                    s_SendThread.IsBackground = true;
                    s_SendThread.Name = "MonitoringManager.SendToSubscriber";
                    s_SendThread.Start();
                }
            }
        }

        public static void StopSendToSubscriberThread()
        {
            // The thread is read before the flag is cleared; the Set wakes it, the inner loop
            // still writes what is queued, then the outer loop sees the flag and ends. Join waits
            // at most 2 s.
            Thread sendThread = s_SendThread;
            s_SendThreadRun = false;
            s_EventSignal.Set();
            if (sendThread != null)
            {
                sendThread.Join(2000);
            }
        }

        /// <summary>
        /// Restarts the sending thread whenever it has died while it should run.
        /// </summary>
        public static void StartCheckSendEventToMonitoringManagerThreadWatchdogTimer()
        {
            lock (s_Lock)
            {
                // Created once; later calls leave the running timer alone. The first check comes
                // 10 s after the start.
                if (s_SendThreadWatchdog == null)
                {
                    s_SendThreadWatchdog = new Timer(CheckSendThread, null, WATCHDOG_PERIOD_MS, WATCHDOG_PERIOD_MS);
                }
            }
        }

        private static void CheckSendThread(object state)
        {
            // Runs on a timer thread without s_Lock; StartSendToSubscriberThread takes the lock
            // and checks again, so overlapping checks do not start two threads. A stopped thread
            // is not restarted, since the flag is false.
            if (s_SendThreadRun && (s_SendThread == null || !s_SendThread.IsAlive))
            {
                if (s_EventLog != null)
                {
                    s_EventLog.LogWarning("The thread sending events to the monitoring clients had stopped: restarted.");
                }
                StartSendToSubscriberThread();
            }
        }

        private static void SendToSubscriber()
        {
            while (s_SendThreadRun)
            {
                // Waits at most 1 s, so the run flag is looked at again at least once a second
                // even with no event.
                s_EventSignal.WaitOne(1000);
                while (true)
                {
                    string sEvent;
                    // Each event is dequeued under the queue lock but written after releasing it,
                    // so NotifyEvent is not held up by a slow event log write.
                    lock (s_Events)
                    {
                        if (s_Events.Count == 0)
                        {
                            break;
                        }
                        sEvent = s_Events.Dequeue();
                    }
                    if (s_EventLog != null)
                    {
                        s_EventLog.LogMessage(sEvent);
                    }
                }
            }
        }

        /// <summary>
        /// Called with s_Lock held. Alarm events play the exclamation sound when sound is on,
        /// whether or not clients are notified; the event is queued only when notification is on.
        /// </summary>
        private static void NotifyEvent(MonitoredObject obj, string sEvent, bool alarm)
        {
            if (alarm && s_ActiveSound)
            {
                try
                {
                    System.Media.SystemSounds.Exclamation.Play();
                }
                catch
                {
                    // no sound device
                }
            }
            if (!s_NotifyMMClients)
            {
                return;
            }
            lock (s_Events)
            {
                // Sortable local timestamp, then type, client id and workstation, e.g. a timestamp
                // followed by "EncoderClient 7 (WS1): Faulty".
                s_Events.Enqueue(DateTime.Now.ToString("s") + " " + obj.ClientType + " " + obj.ClientID + " (" + obj.Workstation + "): " + sEvent);
            }
            s_EventSignal.Set();
        }
        #endregion

        #region Session tickets
        /// <summary>
        /// Draws random 64-bit values until one is non-zero, differs from the server ticket and is
        /// not in s_Tickets; 0 stays free to mean no ticket. Both callers hold s_Lock, so no other
        /// caller can take the same value before it is stored.
        /// </summary>
        private static ulong NewTicket()
        {
            byte[] bytes = new byte[8];
            ulong ulTicket = 0;
            while (ulTicket == 0 || ulTicket == s_ServerSessionTicket || s_Tickets.ContainsKey(ulTicket))
            {
                s_TicketGenerator.GetBytes(bytes);
                ulTicket = BitConverter.ToUInt64(bytes, 0);
            }
            return ulTicket;
        }

        public static ulong GetServerSessionTicket()
        {
            lock (s_Lock)
            {
                // Created on the first call and kept for the process's life; every later call
                // returns the same value.
                if (s_ServerSessionTicket == 0)
                {
                    s_ServerSessionTicket = NewTicket();
                }
                return s_ServerSessionTicket;
            }
        }

        private static bool IsTicketTimeElapsed(MonitoredObject obj, DateTime now)
        {
            // Strictly greater: with 30 min, a ticket last used exactly 30.0 minutes ago is still
            // valid, 30.01 minutes ago is not.
            return (now - obj.LastActivity).TotalMinutes > s_TicketExpiryTimeMinutes;
        }

        /// <summary>
        /// Checks a ticket: the server's, or a logged-in client's used within the expiry time.
        /// A client ticket found out of time is expired and its client logged out.
        /// </summary>
        private static bool CheckTicket(ulong ulSessionTicket, bool updateTimer)
        {
            // The server ticket is checked first, never expires and renews nothing; 0 is excluded
            // so an unset server ticket matches nothing.
            if (ulSessionTicket != 0 && ulSessionTicket == s_ServerSessionTicket)
            {
                return true;
            }
            MonitoredObject obj;
            // Unknown tickets (0 included), tickets expired automatically and tickets of
            // logged-out clients fail with no side effect.
            if (!s_Tickets.TryGetValue(ulSessionTicket, out obj) || obj.TicketExpired || !obj.IsLoggedIn)
            {
                return false;
            }
            DateTime now = DateTime.Now;
            // Expiry is also found here, not only by the timer: a stale ticket logs its client out
            // automatically at the moment it is used.
            if (IsTicketTimeElapsed(obj, now))
            {
                LogoutObject(obj, true, "session ticket expired");
                return false;
            }
            // Only the updating check renews the ticket; ValidateSessionTicketWithNoUpdate and
            // GetClientSessionTicket leave LastActivity as it was.
            if (updateTimer)
            {
                obj.LastActivity = now;
            }
            return true;
        }

        public static bool ValidateSessionTicket(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                return CheckTicket(ulSessionTicket, true);
            }
        }

        public static bool ValidateSessionTicketWithNoUpdate(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                return CheckTicket(ulSessionTicket, false);
            }
        }

        /// <summary>
        /// Answers whether the ticket is the client's own, live ticket.
        /// </summary>
        private static EVVETIATools.eMonRetCodes CheckOwnTicket(MonitoredObject obj, ulong ulSessionTicket)
        {
            // The order of checks decides the code: unknown client or one that logged out on
            // request gives the not-registered code for its type; another ticket gives Denied; a
            // ticket expired automatically or out of time now gives SessionTicketExpired.
            if (obj == null || (!obj.IsLoggedIn && !obj.TicketExpired))
            {
                return NotRegisteredCode(obj == null ? EVVETIATools.eClientType.none : obj.ClientType);
            }
            if (obj.SessionTicket != ulSessionTicket)
            {
                return EVVETIATools.eMonRetCodes.Denied;
            }
            // CheckTicket with update renews a valid ticket, and for a ticket out of time logs the
            // client out automatically before SessionTicketExpired is returned.
            if (obj.TicketExpired || !CheckTicket(ulSessionTicket, true))
            {
                return EVVETIATools.eMonRetCodes.SessionTicketExpired;
            }
            return EVVETIATools.eMonRetCodes.Success;
        }

        private static EVVETIATools.eMonRetCodes NotRegisteredCode(EVVETIATools.eClientType clientType)
        {
            // Encoders and PMS clients get their own not-registered codes; every other type, none
            // included, gets ClientNotRegistered.
            switch (clientType)
            {
                case EVVETIATools.eClientType.EncoderClient:
                    return EVVETIATools.eMonRetCodes.EncoderNotRegistered;
                case EVVETIATools.eClientType.PMSClient:
                    return EVVETIATools.eMonRetCodes.PMSNotRegistered;
                default:
                    return EVVETIATools.eMonRetCodes.ClientNotRegistered;
            }
        }
        #endregion

        #region Login and logout
        private static MonitoredObject FindClient(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType)
        {
            // Linear scan over every object ever created; at most one entry matches, since Login
            // creates one only when this finds none. Logged-out entries are returned too.
            foreach (MonitoredObject obj in s_Objects)
            {
                if (obj.ClientID == clientId && obj.ClientType == clientType && obj.WinAppType == winAppType)
                {
                    return obj;
                }
            }
            return null;
        }

        public static EVVETIATools.eMonRetCodes Login(ulong clientId, string workstation, EVVETIATools.eClientType clientType, ref ulong ulSessionTicket)
        {
            // Needs no ticket, and no check can fail: the result is Success.
            return Login(clientId, workstation, clientType, EVVETIATools.eWinAppType.none, string.Empty, string.Empty, ref ulSessionTicket);
        }

        /// <summary>
        /// Logs a client in with a new ticket; a client already logged in gets a new ticket and its old one ends.
        /// </summary>
        public static EVVETIATools.eMonRetCodes Login(ulong clientId, string workstation, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string clientName, string sessionID, ref ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                // An existing entry is reused, so ObjectID and any transaction it holds survive a
                // new login; its old ticket and walk are dropped first.
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                if (obj == null)
                {
                    obj = new MonitoredObject();
                    // Pre-increment: the first object gets 1.
                    obj.ObjectID = ++s_LastObjectID;
                    obj.ClientID = clientId;
                    obj.ClientType = clientType;
                    obj.WinAppType = winAppType;
                    s_Objects.Add(obj);
                }
                else
                {
                    ForgetTicket(obj);
                }

                DateTime now = DateTime.Now;
                obj.Workstation = workstation ?? string.Empty;
                obj.ClientName = clientName ?? string.Empty;
                obj.SessionID = sessionID ?? string.Empty;
                obj.SessionTicket = NewTicket();
                obj.TicketExpired = false;
                obj.ClientStatus = EVVETIATools.eClientStatus.LoggedIn;
                obj.ObjectStatus = EVVETIATools.eObjStatus.LoggedIn;
                obj.LoginDateTime = now;
                obj.LastActivity = now;
                obj.LastHeartbeat = now;
                obj.HeartbeatPaused = false;
                obj.CloseRequested = false;
                // Registers the new ticket; the old one, removed above, now fails CheckTicket, so
                // a second login of the same client ends the first session.
                s_Tickets[obj.SessionTicket] = obj;

                ulSessionTicket = obj.SessionTicket;
                NotifyEvent(obj, "logged in", false);
                return EVVETIATools.eMonRetCodes.Success;
            }
        }

        /// <summary>
        /// Also drops the ticket's walk position, so a new ticket starts with no walk.
        /// </summary>
        private static void ForgetTicket(MonitoredObject obj)
        {
            s_Tickets.Remove(obj.SessionTicket);
            s_WalkPositions.Remove(obj.SessionTicket);
        }

        /// <summary>
        /// Logs a client out. An automatic logout (no heartbeat, ticket out of time) leaves the ticket
        /// known as expired so that the client is told so; a logout asked for ends the ticket.
        /// </summary>
        private static void LogoutObject(MonitoredObject obj, bool automatic, string reason)
        {
            // Called with s_Lock held, from Logout, LogoutAutomatic, CheckTicket and the heartbeat
            // timer.
            obj.ClientStatus = EVVETIATools.eClientStatus.LoggedOut;
            obj.ObjectStatus = automatic ? EVVETIATools.eObjStatus.TimedOut : EVVETIATools.eObjStatus.LoggedOut;
            obj.LogoutDateTime = DateTime.Now;
            obj.CloseRequested = false;
            // An encoder logging out with a transaction in hand ends it: failed if it had taken it
            // up, canceled if not; ClearRequest then frees the requesting client.
            if (obj.TransID != 0 && obj.ClientType == EVVETIATools.eClientType.EncoderClient)
            {
                s_Transactions[obj.TransID] = obj.RequestTaken ? EVVETIATools.eTransStatus.TransCompletedError : EVVETIATools.eTransStatus.TransCanceled;
                ClearRequest(obj);
            }
            // Example: a web client silent past the timeout keeps its ticket in s_Tickets with
            // TicketExpired, so its next heartbeat gets SessionTicketExpired; after a Logout the
            // ticket is gone and the next heartbeat gets a not-registered code.
            if (automatic)
            {
                obj.TicketExpired = true;
            }
            else
            {
                ForgetTicket(obj);
            }
            // Automatic logouts are raised as alarms, so they can play the sound.
            NotifyEvent(obj, "logged out (" + reason + ")", automatic);
        }

        public static EVVETIATools.eMonRetCodes Logout(ulong clientId, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            return Logout(clientId, clientType, EVVETIATools.eWinAppType.none, ulSessionTicket);
        }

        /// <summary>
        /// Logs a client out with its own ticket, or with the server's.
        /// </summary>
        public static EVVETIATools.eMonRetCodes Logout(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Success;
                // A client already logged out gets a not-registered code, even when its ticket
                // expired automatically.
                if (obj == null || !obj.IsLoggedIn)
                {
                    return NotRegisteredCode(clientType);
                }
                // Any ticket other than a non-zero server ticket must be the client's own; with
                // the server ticket the client is logged out with no further check.
                if (ulSessionTicket != s_ServerSessionTicket || ulSessionTicket == 0)
                {
                    eRetVal = CheckOwnTicket(obj, ulSessionTicket);
                }
                if (eRetVal == EVVETIATools.eMonRetCodes.Success)
                {
                    // A logout asked for removes the ticket, unlike the automatic one.
                    LogoutObject(obj, false, "logout");
                }
                return eRetVal;
            }
        }

        /// <summary>
        /// Logs a client out on the server's behalf: its ticket expires.
        /// </summary>
        public static EVVETIATools.eMonRetCodes LogoutAutomatic(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType)
        {
            lock (s_Lock)
            {
                // Needs no ticket; the client's ticket stays known as expired, so its next call
                // learns that the session ended.
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                if (obj == null || !obj.IsLoggedIn)
                {
                    return NotRegisteredCode(clientType);
                }
                LogoutObject(obj, true, "automatic logout");
                return EVVETIATools.eMonRetCodes.Success;
            }
        }

        public static ulong GetClientSessionTicket(ulong clientId, EVVETIATools.eClientType clientType, ref ulong ulSessionTicket)
        {
            return GetClientSessionTicket(clientId, clientType, EVVETIATools.eWinAppType.none, ref ulSessionTicket);
        }

        /// <summary>
        /// The live ticket of a logged-in client, or 0.
        /// </summary>
        public static ulong GetClientSessionTicket(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ref ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                // The ref and the return carry the same value; the no-update check means reading a
                // ticket does not keep the client alive, though a ticket out of time still logs
                // the client out here and 0 comes back.
                ulSessionTicket = 0;
                if (obj != null && CheckTicket(obj.SessionTicket, false))
                {
                    ulSessionTicket = obj.SessionTicket;
                }
                return ulSessionTicket;
            }
        }

        public static DateTime GetLastLoginDateTime(ulong clientId, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            return GetLastLoginDateTime(clientId, clientType, EVVETIATools.eWinAppType.none, ulSessionTicket);
        }

        public static DateTime GetLastLoginDateTime(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                // The ticket checked and renewed is the caller's, any valid one, not that of the
                // client looked up; MinValue means a bad ticket, an unknown client, or no such
                // event yet.
                if (!CheckTicket(ulSessionTicket, true) || obj == null)
                {
                    return DateTime.MinValue;
                }
                return obj.LoginDateTime;
            }
        }

        public static DateTime GetLastLogoutDateTime(ulong clientId, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            return GetLastLogoutDateTime(clientId, clientType, EVVETIATools.eWinAppType.none, ulSessionTicket);
        }

        public static DateTime GetLastLogoutDateTime(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                if (!CheckTicket(ulSessionTicket, true) || obj == null)
                {
                    return DateTime.MinValue;
                }
                return obj.LogoutDateTime;
            }
        }

        /// <summary>
        /// When the ticket was given: the client's login, or the server's start for the server's ticket.
        /// </summary>
        public static DateTime GetTDateTime(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj;
                // No validity check here: a ticket expired automatically still maps to its login
                // time; a removed or unknown ticket gives MinValue.
                if (ulSessionTicket != 0 && ulSessionTicket == s_ServerSessionTicket)
                {
                    return s_ServerStart;
                }
                if (s_Tickets.TryGetValue(ulSessionTicket, out obj))
                {
                    return obj.LoginDateTime;
                }
                return DateTime.MinValue;
            }
        }

        public static int GetLoggedClientQty(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                int iQty = 0;
                // Counts clients of every type, NotAvailable and WaitingServiceResponse ones
                // included; a bad ticket also gives 0.
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return iQty;
                }
                foreach (MonitoredObject obj in s_Objects)
                {
                    if (obj.IsLoggedIn)
                    {
                        iQty++;
                    }
                }
                return iQty;
            }
        }
        #endregion

        #region Heartbeats
        public static EVVETIATools.eMonRetCodes ClientSignalHeartbeat(ulong clientId, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            // A null session id skips the session match.
            return ClientSignalHeartbeat(clientId, clientType, EVVETIATools.eWinAppType.none, null, ulSessionTicket);
        }

        /// <summary>
        /// A client says it is alive (and renews its ticket). A client asked to close is denied;
        /// a client found unavailable is available again.
        /// </summary>
        public static EVVETIATools.eMonRetCodes ClientSignalHeartbeat(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sessionID, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                // The client's own ticket is checked first, which also renews it; then the session
                // id, when one is given.
                EVVETIATools.eMonRetCodes eRetVal = CheckOwnTicket(obj, ulSessionTicket);
                if (eRetVal != EVVETIATools.eMonRetCodes.Success)
                {
                    return eRetVal;
                }
                if (sessionID != null && sessionID != obj.SessionID)
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                // LastHeartbeat is updated before the close check, so a client asked to close is
                // not logged out for silence while it keeps calling; it only gets Denied.
                obj.LastHeartbeat = DateTime.Now;
                if (obj.CloseRequested)
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                // NotAvailable ends at the next heartbeat; WaitingServiceResponse is left as set.
                if (obj.ClientStatus == EVVETIATools.eClientStatus.NotAvailable)
                {
                    obj.ClientStatus = EVVETIATools.eClientStatus.LoggedIn;
                }
                return EVVETIATools.eMonRetCodes.Success;
            }
        }

        /// <summary>
        /// One heartbeat for every client of a type logged in on a workstation.
        /// </summary>
        private static EVVETIATools.eMonRetCodes BatchSignalHeartbeat(string sWorkstationName, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                // One valid ticket, the server's or any client's, refreshes every matching client;
                // unlike ClientSignalHeartbeat it leaves ClientStatus and close requests alone.
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                // Starts as the not-registered code for the type and turns to Success once one
                // client matches; the workstation compare ignores case.
                EVVETIATools.eMonRetCodes eRetVal = NotRegisteredCode(clientType);
                DateTime now = DateTime.Now;
                foreach (MonitoredObject obj in s_Objects)
                {
                    if (obj.ClientType == clientType && obj.IsLoggedIn && !obj.TicketExpired
                        && string.Equals(obj.Workstation, sWorkstationName, StringComparison.OrdinalIgnoreCase))
                    {
                        obj.LastHeartbeat = now;
                        // LastActivity is renewed too, so these clients' tickets do not expire
                        // while the batch heartbeats keep coming.
                        obj.LastActivity = now;
                        eRetVal = EVVETIATools.eMonRetCodes.Success;
                    }
                }
                return eRetVal;
            }
        }

        public static EVVETIATools.eMonRetCodes PMSBatchSignalHeartbeat(string sWorkstationName, ulong ulSessionTicket)
        {
            return BatchSignalHeartbeat(sWorkstationName, EVVETIATools.eClientType.PMSClient, ulSessionTicket);
        }

        public static EVVETIATools.eMonRetCodes EncoderBatchSignalHeartbeat(string sWorkstationName, ulong ulSessionTicket)
        {
            return BatchSignalHeartbeat(sWorkstationName, EVVETIATools.eClientType.EncoderClient, ulSessionTicket);
        }

        private static EVVETIATools.eMonRetCodes SetHeartbeatPaused(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sSessionID, bool paused)
        {
            lock (s_Lock)
            {
                // Identified by session id instead of a ticket; a null id never matches, since
                // SessionID is stored as empty at worst.
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                if (obj == null || !obj.IsLoggedIn)
                {
                    return NotRegisteredCode(clientType);
                }
                if (sSessionID != obj.SessionID)
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                obj.HeartbeatPaused = paused;
                // Also resets LastHeartbeat, so on resume the client gets a full timeout before
                // the checker can log it out.
                obj.LastHeartbeat = DateTime.Now;
                return EVVETIATools.eMonRetCodes.Success;
            }
        }

        /// <summary>
        /// While paused, the heartbeat checker leaves the client logged in.
        /// </summary>
        public static EVVETIATools.eMonRetCodes PauseHeartbeat(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sSessionID)
        {
            return SetHeartbeatPaused(clientId, clientType, winAppType, sSessionID, true);
        }

        public static EVVETIATools.eMonRetCodes ResumeHeartbeat(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sSessionID)
        {
            return SetHeartbeatPaused(clientId, clientType, winAppType, sSessionID, false);
        }

        public static void StartHeartbeatChecker()
        {
            lock (s_Lock)
            {
                // Created once; the first check comes 5 s after the start.
                if (s_HeartbeatChecker == null)
                {
                    s_HeartbeatChecker = new Timer(CheckHeartbeats, null, HEARTBEAT_CHECK_PERIOD_MS, HEARTBEAT_CHECK_PERIOD_MS);
                }
            }
        }

        /// <summary>
        /// Logs out automatically the web clients silent for longer than the heartbeat timeout
        /// (unless paused), and every client whose ticket is out of time.
        /// </summary>
        private static void CheckHeartbeats(object state)
        {
            // Runs on a timer thread; the try keeps an exception from leaving the callback and
            // writes it to the event log instead.
            try
            {
                lock (s_Lock)
                {
                    DateTime now = DateTime.Now;
                    // LogoutObject changes fields only, not s_Objects, so the foreach can go on
                    // after a logout.
                    foreach (MonitoredObject obj in s_Objects)
                    {
                        if (!obj.IsLoggedIn || obj.TicketExpired)
                        {
                            continue;
                        }
                        // Example: timeout 120 s, last heartbeat 121 s ago, not paused: logged out
                        // for no heartbeat. Other client types are checked on ticket age only.
                        if (obj.ClientType == EVVETIATools.eClientType.WebClient && !obj.HeartbeatPaused
                            && (now - obj.LastHeartbeat).TotalSeconds > s_WebClientHeartbeatTimeoutSeconds)
                        {
                            LogoutObject(obj, true, "no heartbeat");
                        }
                        else if (IsTicketTimeElapsed(obj, now))
                        {
                            LogoutObject(obj, true, "session ticket expired");
                        }
                    }
                }
            }
            catch (Exception e)
            {
                if (s_EventLog != null)
                {
                    s_EventLog.LogError(e);
                }
            }
        }
        #endregion

        #region Client, object and encoder status
        /// <summary>
        /// The object the ticket holder looks at: the one its GetFirst/GetNext walk stands on, or itself (null for a ticket not valid).
        /// </summary>
        private static MonitoredObject CurrentObject(ulong ulSessionTicket)
        {
            int iPosition;
            MonitoredObject obj = null;
            // Used by the getters that take only a ticket. Before GetFirst they describe the
            // ticket's own client, or nothing for the server ticket, which maps to no object;
            // after it, the walked object.
            if (!CheckTicket(ulSessionTicket, true))
            {
                return null;
            }
            if (s_WalkPositions.TryGetValue(ulSessionTicket, out iPosition))
            {
                // After GetNext has run past the last object the index equals Count, which reads
                // as no object.
                if (iPosition < s_Objects.Count)
                {
                    obj = s_Objects[iPosition];
                }
            }
            else
            {
                s_Tickets.TryGetValue(ulSessionTicket, out obj);
            }
            return obj;
        }

        public static EVVETIATools.eClientStatus GetClientStatus(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CurrentObject(ulSessionTicket);
                return obj == null ? EVVETIATools.eClientStatus.none : obj.ClientStatus;
            }
        }

        public static EVVETIATools.eObjStatus GetObjectStatus(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CurrentObject(ulSessionTicket);
                return obj == null ? EVVETIATools.eObjStatus.none : obj.ObjectStatus;
            }
        }

        public static EVVETIATools.eClientType GetClientType(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CurrentObject(ulSessionTicket);
                return obj == null ? EVVETIATools.eClientType.none : obj.ClientType;
            }
        }

        public static EVVETIATools.eWinAppType GetWinAppType(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CurrentObject(ulSessionTicket);
                return obj == null ? EVVETIATools.eWinAppType.none : obj.WinAppType;
            }
        }

        public static ulong GetObjectID(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CurrentObject(ulSessionTicket);
                return obj == null ? 0 : obj.ObjectID;
            }
        }

        /// <summary>
        /// A client's status (returned) and its object status (retStatus).
        /// </summary>
        public static ulong GetClientStatus(ulong clientId, ref long retStatus, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CheckTicket(ulSessionTicket, true) ? FindClient(clientId, clientType, winAppType) : null;
                // Enum values travel as integers; a bad ticket or unknown client gives none for
                // both.
                retStatus = (long)(obj == null ? EVVETIATools.eObjStatus.none : obj.ObjectStatus);
                return (ulong)(obj == null ? EVVETIATools.eClientStatus.none : obj.ClientStatus);
            }
        }

        public static ulong GetClientStatus(ulong clientId, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            long retStatus = 0;
            // The object status is read and dropped.
            return GetClientStatus(clientId, ref retStatus, clientType, EVVETIATools.eWinAppType.none, ulSessionTicket);
        }

        /// <summary>
        /// An encoder's status (returned), its object status (retStatus), who asked it for what is
        /// waiting, and whether it must run a cleaning cycle (asked for, or due after its card cycles).
        /// </summary>
        public static ulong GetEncoderStatus(ulong encoderId, ref long retStatus, ref string reqComputerName, ref string requesterName, ref bool doesEncoderNeedCleaning, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                // On a bad ticket or unknown encoder only retStatus is written; the other ref
                // values keep what the caller passed.
                MonitoredObject obj = CheckTicket(ulSessionTicket, true) ? FindEncoder(encoderId) : null;
                if (obj == null)
                {
                    retStatus = (long)EVVETIATools.eObjStatus.none;
                    return (ulong)EVVETIATools.eClientStatus.none;
                }
                retStatus = (long)obj.ObjectStatus;
                reqComputerName = obj.ReqComputerName;
                requesterName = obj.RequesterName;
                // Example: limit 500 and the encoder last reported 500 cycles: it needs cleaning
                // even with no cleaning request.
                doesEncoderNeedCleaning = obj.CleanEncoder || IsCleaningDue(obj);
                return (ulong)obj.ClientStatus;
            }
        }

        public static string GetExtraInfo(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CheckTicket(ulSessionTicket, true) ? FindClient(clientId, clientType, winAppType) : null;
                if (obj == null)
                {
                    return string.Empty;
                }
                // Example: "Desk 1 on WS1 (session abc)"; the session part is left out when
                // SessionID is empty.
                return obj.ClientName + " on " + obj.Workstation + (obj.SessionID.Length > 0 ? " (session " + obj.SessionID + ")" : string.Empty);
            }
        }

        public static string GetClientStatusMessage(EVVETIATools.eClientStatus eStatus, ulong ulSessionTicket)
        {
            // Message texts need a valid ticket, which they also renew; a bad ticket gives an
            // empty string.
            if (!ValidateSessionTicket(ulSessionTicket))
            {
                return string.Empty;
            }
            switch (eStatus)
            {
                case EVVETIATools.eClientStatus.LoggedIn: return "Logged in";
                case EVVETIATools.eClientStatus.LoggedOut: return "Logged out";
                case EVVETIATools.eClientStatus.WaitingServiceResponse: return "Waiting for a service response";
                case EVVETIATools.eClientStatus.NotAvailable: return "Not available";
                default: return "Information not available";
            }
        }

        public static string GetObjectStatusMessage(EVVETIATools.eObjStatus eStatus, ulong ulSessionTicket)
        {
            if (!ValidateSessionTicket(ulSessionTicket))
            {
                return string.Empty;
            }
            switch (eStatus)
            {
                case EVVETIATools.eObjStatus.Ready: return "Ready";
                case EVVETIATools.eObjStatus.LoggedIn: return "Logged in";
                case EVVETIATools.eObjStatus.LoggedOut: return "Logged out";
                case EVVETIATools.eObjStatus.ProcReq: return "Processing a request";
                case EVVETIATools.eObjStatus.TimedOut: return "Timed out";
                case EVVETIATools.eObjStatus.Reseting: return "Resetting";
                case EVVETIATools.eObjStatus.Faulty: return "Faulty";
                case EVVETIATools.eObjStatus.Busy: return "Busy";
                case EVVETIATools.eObjStatus.Starting: return "Starting";
                case EVVETIATools.eObjStatus.ProcReqRemoveCard: return "Processing a request: remove the card";
                case EVVETIATools.eObjStatus.ProcReqCardReadEncStarted: return "Processing a request: card reading or encoding started";
                default: return "Information not available";
            }
        }

        public static string GetMonRetCodesMessage(EVVETIATools.eMonRetCodes eCode, ulong ulSessionTicket)
        {
            if (!ValidateSessionTicket(ulSessionTicket))
            {
                return string.Empty;
            }
            switch (eCode)
            {
                case EVVETIATools.eMonRetCodes.Success: return "Success";
                case EVVETIATools.eMonRetCodes.Failed: return "Failed";
                case EVVETIATools.eMonRetCodes.Registered: return "Registered";
                case EVVETIATools.eMonRetCodes.NotRegistered: return "Not registered";
                case EVVETIATools.eMonRetCodes.Denied: return "Denied";
                case EVVETIATools.eMonRetCodes.ResourceIsProcessingRequest: return "The resource is processing a request";
                case EVVETIATools.eMonRetCodes.NotReady: return "Not ready";
                case EVVETIATools.eMonRetCodes.NoRequestMade: return "No request made";
                case EVVETIATools.eMonRetCodes.EncoderNotRegistered: return "Encoder not registered";
                case EVVETIATools.eMonRetCodes.ClientNotRegistered: return "Client not registered";
                case EVVETIATools.eMonRetCodes.TransNotRegistered: return "Transaction not registered";
                case EVVETIATools.eMonRetCodes.AdminNotRegistered: return "Administrator not registered";
                case EVVETIATools.eMonRetCodes.PMSNotRegistered: return "PMS not registered";
                case EVVETIATools.eMonRetCodes.SessionTicketExpired: return "Session ticket expired";
                case EVVETIATools.eMonRetCodes.DeniedMaxLogins: return "Denied: maximum number of logins reached";
                // Any code not listed, none included, reads "Information not available".
                default: return "Information not available";
            }
        }

        /// <summary>
        /// A client is asked to close: it waits for that service, and its heartbeats are denied until it logs out.
        /// </summary>
        public static EVVETIATools.eMonRetCodes ClientCloseRequest(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            return SetClientStatus(clientId, clientType, winAppType, ulSessionTicket, EVVETIATools.eClientStatus.WaitingServiceResponse, "asked to close");
        }

        /// <summary>
        /// A client is not available: so it stays until its next heartbeat.
        /// </summary>
        public static EVVETIATools.eMonRetCodes ClientUnavailable(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            return SetClientStatus(clientId, clientType, winAppType, ulSessionTicket, EVVETIATools.eClientStatus.NotAvailable, "not available");
        }

        private static EVVETIATools.eMonRetCodes SetClientStatus(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket, EVVETIATools.eClientStatus eStatus, string sEvent)
        {
            lock (s_Lock)
            {
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                // Any valid ticket may change any logged-in client's status.
                if (obj == null || !obj.IsLoggedIn)
                {
                    return NotRegisteredCode(clientType);
                }
                obj.ClientStatus = eStatus;
                // CloseRequested follows the status set: a close request sets it and
                // ClientUnavailable clears it, so marking a client unavailable cancels an earlier
                // close request.
                obj.CloseRequested = eStatus == EVVETIATools.eClientStatus.WaitingServiceResponse;
                NotifyEvent(obj, sEvent, false);
                return EVVETIATools.eMonRetCodes.Success;
            }
        }
        #endregion

        #region Monitored objects
        public static DataTable GetMonObjectList(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                if (!CheckTicket(ulSessionTicket, true))
                {
                    // null, not an empty table, for a bad ticket.
                    return null;
                }
                DataTable dtObjects = new DataTable("MonObjects");
                dtObjects.Columns.Add("ObjectID", typeof(ulong));
                dtObjects.Columns.Add("ClientID", typeof(ulong));
                dtObjects.Columns.Add("ClientType", typeof(string));
                dtObjects.Columns.Add("WinAppType", typeof(string));
                dtObjects.Columns.Add("Workstation", typeof(string));
                dtObjects.Columns.Add("ClientName", typeof(string));
                dtObjects.Columns.Add("ClientStatus", typeof(string));
                dtObjects.Columns.Add("ObjectStatus", typeof(string));
                dtObjects.Columns.Add("LoginDateTime", typeof(DateTime));
                dtObjects.Columns.Add("LogoutDateTime", typeof(DateTime));
                dtObjects.Columns.Add("LastHeartbeat", typeof(DateTime));
                dtObjects.Columns.Add("TransID", typeof(long));
                // Every object ever created, logged-out ones too, in creation order; enums go in
                // as their names, and LogoutDateTime is MinValue until a first logout.
                foreach (MonitoredObject obj in s_Objects)
                {
                    dtObjects.Rows.Add(obj.ObjectID, obj.ClientID, obj.ClientType.ToString(), obj.WinAppType.ToString(),
                        obj.Workstation, obj.ClientName, obj.ClientStatus.ToString(), obj.ObjectStatus.ToString(),
                        obj.LoginDateTime, obj.LogoutDateTime, obj.LastHeartbeat, obj.TransID);
                }
                return dtObjects;
            }
        }

        /// <summary>
        /// Starts the ticket holder's walk over the monitored objects: none (no object) or Success.
        /// </summary>
        public static EVVETIATools.eMonRetCodes GetFirst(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                // Resets the walk to the first object even when one was under way; from now on the
                // single-ticket getters describe the walked object. The server ticket's walk
                // stays, since that ticket is never removed.
                s_WalkPositions[ulSessionTicket] = 0;
                return s_Objects.Count > 0 ? EVVETIATools.eMonRetCodes.Success : EVVETIATools.eMonRetCodes.none;
            }
        }

        /// <summary>
        /// Steps the walk to the next object: none past the last one.
        /// </summary>
        public static EVVETIATools.eMonRetCodes GetNext(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                int iPosition;
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                if (!s_WalkPositions.TryGetValue(ulSessionTicket, out iPosition))
                {
                    // GetNext without GetFirst for this ticket answers NoRequestMade.
                    return EVVETIATools.eMonRetCodes.NoRequestMade;
                }
                // Clamped at Count: with 3 objects positions go 1, 2 (Success), then 3 and stay 3
                // (none).
                iPosition = Math.Min(iPosition + 1, s_Objects.Count);
                s_WalkPositions[ulSessionTicket] = iPosition;
                return iPosition < s_Objects.Count ? EVVETIATools.eMonRetCodes.Success : EVVETIATools.eMonRetCodes.none;
            }
        }
        #endregion

        #region Transactions
        public static EVVETIATools.eTransStatus GetTransactionStatus(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject obj = CurrentObject(ulSessionTicket);
                EVVETIATools.eTransStatus eStatus;
                // Status of the transaction held by the current object, walked or own; an object
                // holding none gives none, since 0 is never a key.
                if (obj == null || !s_Transactions.TryGetValue(obj.TransID, out eStatus))
                {
                    return EVVETIATools.eTransStatus.none;
                }
                return eStatus;
            }
        }

        public static EVVETIATools.eTransStatus GetTransactionStatus(long transID, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                EVVETIATools.eTransStatus eStatus;
                if (!CheckTicket(ulSessionTicket, true) || !s_Transactions.TryGetValue(transID, out eStatus))
                {
                    return EVVETIATools.eTransStatus.none;
                }
                return eStatus;
            }
        }

        /// <summary>
        /// Sets a transaction's status. A status that is no longer pending ends the transaction: the
        /// encoder that carried it out and the client that asked for it are free again.
        /// </summary>
        public static EVVETIATools.eMonRetCodes SetTransactionStatus(long transID, EVVETIATools.eTransStatus transStatus, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                // Only ids created by ClientRequestEncoder can be set.
                if (!s_Transactions.ContainsKey(transID))
                {
                    return EVVETIATools.eMonRetCodes.TransNotRegistered;
                }
                s_Transactions[transID] = transStatus;
                // A final status (anything not pending, e.g. TransCanceled) frees each encoder
                // holding this id, and through ClearRequest its requester; a pending status only
                // records the step.
                if (!IsPending(transStatus))
                {
                    foreach (MonitoredObject obj in s_Objects)
                    {
                        if (obj.TransID == transID && obj.ClientType == EVVETIATools.eClientType.EncoderClient)
                        {
                            ClearRequest(obj);
                        }
                    }
                }
                return EVVETIATools.eMonRetCodes.Success;
            }
        }

        private static bool IsPending(EVVETIATools.eTransStatus transStatus)
        {
            // The four steps before a transaction ends; ClientRequestEncoder also refuses an id
            // still in one of them.
            return transStatus == EVVETIATools.eTransStatus.TransCreated
                || transStatus == EVVETIATools.eTransStatus.TransPending
                || transStatus == EVVETIATools.eTransStatus.TransPendingRemoveCard
                || transStatus == EVVETIATools.eTransStatus.TransPendingCardReadEncStarted;
        }

        /// <summary>
        /// The transaction a client asked for, or the one an encoder was asked to carry out (0: none).
        /// </summary>
        public static ulong GetTransactionId(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType)
        {
            lock (s_Lock)
            {
                // Needs no ticket; the stored long is returned as ulong, 0 meaning none.
                MonitoredObject obj = FindClient(clientId, clientType, winAppType);
                return obj == null ? 0 : (ulong)obj.TransID;
            }
        }
        #endregion

        #region Card encoders
        private static MonitoredObject FindEncoder(ulong encID)
        {
            // Encoders are looked up with eWinAppType.none only, so an encoder that logged in with
            // another application type is not found here.
            return FindClient(encID, EVVETIATools.eClientType.EncoderClient, EVVETIATools.eWinAppType.none);
        }

        private static bool IsCleaningDue(MonitoredObject encoder)
        {
            // Example: limit 0 is never due; limit 500 with 499 cycles is not due, with 500 it is.
            return s_NumberOfCyclesBeforeCleaning > 0 && encoder.CyclesSinceLastCleaning >= s_NumberOfCyclesBeforeCleaning;
        }

        private static void ClearRequest(MonitoredObject encoder)
        {
            // The requester is released only if it still holds this same transaction, so one that
            // has moved on to another request is left alone; a client asked to close stays in
            // WaitingServiceResponse.
            if (encoder.Requester != null && encoder.Requester.TransID == encoder.TransID)
            {
                if (encoder.Requester.ClientStatus == EVVETIATools.eClientStatus.WaitingServiceResponse && !encoder.Requester.CloseRequested)
                {
                    encoder.Requester.ClientStatus = EVVETIATools.eClientStatus.LoggedIn;
                }
                encoder.Requester.TransID = 0;
            }
            encoder.TransID = 0;
            encoder.RequestTaken = false;
            encoder.ReqComputerName = string.Empty;
            encoder.RequesterName = string.Empty;
            // Clears the cleaning flag; CyclesSinceLastCleaning changes only with the encoder's
            // next report.
            encoder.CleanEncoder = false;
            encoder.Requester = null;
        }

        /// <summary>
        /// A client asks a ready encoder to carry out a transaction (or a cleaning cycle). An encoder due
        /// for cleaning takes only a cleaning request.
        /// </summary>
        public static EVVETIATools.eMonRetCodes ClientRequestEncoder(ulong clientId, EVVETIATools.eClientType clientType, ulong encID, long transID, string reqComputerName, string requesterName, bool cleanEncoder, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                if (!CheckTicket(ulSessionTicket, true))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                MonitoredObject encoder = FindEncoder(encID);
                if (encoder == null || !encoder.IsLoggedIn)
                {
                    return EVVETIATools.eMonRetCodes.EncoderNotRegistered;
                }
                // The first failing check gives the code: encoder holding a transaction or Busy
                // gives ResourceIsProcessingRequest; not Ready gives NotReady; cleaning due for a
                // non-cleaning request, or a bad id, gives Denied.
                if (encoder.TransID != 0 || encoder.ObjectStatus == EVVETIATools.eObjStatus.Busy)
                {
                    return EVVETIATools.eMonRetCodes.ResourceIsProcessingRequest;
                }
                if (encoder.ObjectStatus != EVVETIATools.eObjStatus.Ready)
                {
                    return EVVETIATools.eMonRetCodes.NotReady;
                }
                if (IsCleaningDue(encoder) && !cleanEncoder)
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }
                // Id 0 is refused, and so is an id still pending; a finished id may be used again,
                // e.g. id 42 after TransCanceled.
                if (transID == 0 || (s_Transactions.ContainsKey(transID) && IsPending(s_Transactions[transID])))
                {
                    return EVVETIATools.eMonRetCodes.Denied;
                }

                MonitoredObject requester;
                // The requester is the ticket's own client when it matches clientId and
                // clientType, else it is looked up with eWinAppType.none; with the server ticket
                // and no such client the request goes on with no requester to release.
                s_Tickets.TryGetValue(ulSessionTicket, out requester);
                if (requester == null || requester.ClientID != clientId || requester.ClientType != clientType)
                {
                    requester = FindClient(clientId, clientType, EVVETIATools.eWinAppType.none);
                }
                if (requester != null)
                {
                    requester.TransID = transID;
                    // The requester waits on this transaction until ClearRequest puts it back to
                    // LoggedIn.
                    requester.ClientStatus = EVVETIATools.eClientStatus.WaitingServiceResponse;
                }
                encoder.TransID = transID;
                encoder.RequestTaken = false;
                encoder.ReqComputerName = reqComputerName ?? string.Empty;
                encoder.RequesterName = requesterName ?? string.Empty;
                encoder.CleanEncoder = cleanEncoder;
                encoder.Requester = requester;
                // Any earlier status of this id is overwritten by TransCreated.
                s_Transactions[transID] = EVVETIATools.eTransStatus.TransCreated;
                NotifyEvent(encoder, "requested by " + encoder.RequesterName + " on " + encoder.ReqComputerName + " for transaction " + transID, false);
                return EVVETIATools.eMonRetCodes.Success;
            }
        }

        /// <summary>
        /// Sets an encoder's status; the encoder must be logged in, and its ticket live when one is given.
        /// </summary>
        private static EVVETIATools.eMonRetCodes SetEncoderStatus(ulong encID, bool checkTicket, ulong ulSessionTicket, EVVETIATools.eObjStatus eStatus, out MonitoredObject encoder)
        {
            // Called with s_Lock held. Registration is checked before the ticket, so an unknown
            // encoder gets EncoderNotRegistered even with a bad ticket; only a change of status
            // raises an event, and Faulty raises it as an alarm.
            encoder = FindEncoder(encID);
            if (encoder == null || !encoder.IsLoggedIn)
            {
                return EVVETIATools.eMonRetCodes.EncoderNotRegistered;
            }
            if (checkTicket && !CheckTicket(ulSessionTicket, true))
            {
                return EVVETIATools.eMonRetCodes.Denied;
            }
            if (encoder.ObjectStatus != eStatus)
            {
                encoder.ObjectStatus = eStatus;
                NotifyEvent(encoder, eStatus.ToString(), eStatus == EVVETIATools.eObjStatus.Faulty);
            }
            return EVVETIATools.eMonRetCodes.Success;
        }

        /// <summary>
        /// The encoder takes up the transaction it was asked for; the transaction goes to the given pending status.
        /// </summary>
        private static EVVETIATools.eMonRetCodes EncoderProcessingRequest(ulong encID, long transID, ulong ulSessionTicket, EVVETIATools.eObjStatus eStatus, EVVETIATools.eTransStatus eTransStatus)
        {
            lock (s_Lock)
            {
                MonitoredObject encoder = FindEncoder(encID);
                if (encoder == null || !encoder.IsLoggedIn)
                {
                    return EVVETIATools.eMonRetCodes.EncoderNotRegistered;
                }
                // The encoder must hold a request, and for this same id; the ticket is then
                // checked by SetEncoderStatus. Reporting the same step twice rewrites the same
                // values with no new event.
                if (encoder.TransID == 0)
                {
                    return EVVETIATools.eMonRetCodes.NoRequestMade;
                }
                if (encoder.TransID != transID)
                {
                    return EVVETIATools.eMonRetCodes.TransNotRegistered;
                }
                EVVETIATools.eMonRetCodes eRetVal = SetEncoderStatus(encID, true, ulSessionTicket, eStatus, out encoder);
                if (eRetVal == EVVETIATools.eMonRetCodes.Success)
                {
                    encoder.RequestTaken = true;
                    // The transaction moves to the given pending step, e.g. TransPending alongside
                    // ProcReq.
                    s_Transactions[transID] = eTransStatus;
                }
                return eRetVal;
            }
        }

        public static EVVETIATools.eMonRetCodes EncoderIsProcessingRequest(ulong encID, long transID, ulong ulSessionTicket)
        {
            return EncoderProcessingRequest(encID, transID, ulSessionTicket, EVVETIATools.eObjStatus.ProcReq, EVVETIATools.eTransStatus.TransPending);
        }

        public static EVVETIATools.eMonRetCodes EncoderIsProcessingRequestRemoveCard(long encID, long transID, ulong ulSessionTicket)
        {
            // The encoder id arrives as long and is cast to ulong for the lookup.
            return EncoderProcessingRequest((ulong)encID, transID, ulSessionTicket, EVVETIATools.eObjStatus.ProcReqRemoveCard, EVVETIATools.eTransStatus.TransPendingRemoveCard);
        }

        public static EVVETIATools.eMonRetCodes EncoderIsProcessingCardReadingEncodingStarted(long encID, long transID, ulong ulSessionTicket)
        {
            return EncoderProcessingRequest((ulong)encID, transID, ulSessionTicket, EVVETIATools.eObjStatus.ProcReqCardReadEncStarted, EVVETIATools.eTransStatus.TransPendingCardReadEncStarted);
        }

        /// <summary>
        /// The encoder processes the data of the transaction it took up.
        /// </summary>
        public static EVVETIATools.eMonRetCodes EncoderIsProcessingData(ulong encID, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject encoder = FindEncoder(encID);
                if (encoder == null || !encoder.IsLoggedIn)
                {
                    return EVVETIATools.eMonRetCodes.EncoderNotRegistered;
                }
                if (!encoder.RequestTaken)
                {
                    return EVVETIATools.eMonRetCodes.NoRequestMade;
                }
                // Moves the encoder back to ProcReq, e.g. from ProcReqRemoveCard, without touching
                // the transaction status.
                return SetEncoderStatus(encID, true, ulSessionTicket, EVVETIATools.eObjStatus.ProcReq, out encoder);
            }
        }

        /// <summary>
        /// The encoder starts up: it takes no request until it is ready.
        /// </summary>
        public static EVVETIATools.eMonRetCodes EncoderIsStarting(ulong encID)
        {
            lock (s_Lock)
            {
                MonitoredObject encoder;
                // Needs no ticket (0 with checkTicket false), but the encoder must be logged in;
                // while Starting, ClientRequestEncoder answers NotReady.
                return SetEncoderStatus(encID, false, 0, EVVETIATools.eObjStatus.Starting, out encoder);
            }
        }

        /// <summary>
        /// The encoder is busy with work of its own: requests wait.
        /// </summary>
        public static EVVETIATools.eMonRetCodes EncoderIsBusy(ulong encID, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject encoder;
                // While Busy, ClientRequestEncoder answers ResourceIsProcessingRequest; a
                // transaction already held is left as it is.
                return SetEncoderStatus(encID, true, ulSessionTicket, EVVETIATools.eObjStatus.Busy, out encoder);
            }
        }

        /// <summary>
        /// The encoder is faulty: the transaction it holds ends in error.
        /// </summary>
        public static EVVETIATools.eMonRetCodes EncoderIsFaulty(ulong encID, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject encoder;
                EVVETIATools.eMonRetCodes eRetVal = SetEncoderStatus(encID, true, ulSessionTicket, EVVETIATools.eObjStatus.Faulty, out encoder);
                if (eRetVal == EVVETIATools.eMonRetCodes.Success && encoder.TransID != 0)
                {
                    // The held transaction ends as TransCompletedError whether or not the encoder
                    // had taken it up, and the requester is freed.
                    s_Transactions[encoder.TransID] = EVVETIATools.eTransStatus.TransCompletedError;
                    ClearRequest(encoder);
                }
                return eRetVal;
            }
        }

        /// <summary>
        /// The encoder is ready for a new request, having run so many card cycles since its last cleaning
        /// (a cleaning cycle sets them back to 0). A transaction it had taken up is over.
        /// </summary>
        public static EVVETIATools.eMonRetCodes EncoderIsReadyToEncode(ulong encID, int cyclesSinceLastCleaning, ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                MonitoredObject encoder;
                EVVETIATools.eMonRetCodes eRetVal = SetEncoderStatus(encID, true, ulSessionTicket, EVVETIATools.eObjStatus.Ready, out encoder);
                if (eRetVal == EVVETIATools.eMonRetCodes.Success)
                {
                    // The encoder's count replaces the stored one, so the cleaning state follows
                    // its report: after a cleaning cycle it reports 0 and IsCleaningDue turns
                    // false.
                    encoder.CyclesSinceLastCleaning = cyclesSinceLastCleaning;
                    // A request not yet taken up stays in place, so a Ready report does not drop a
                    // request just made; one taken up is cleared, and the transaction keeps
                    // whatever status was last set for it.
                    if (encoder.RequestTaken)
                    {
                        ClearRequest(encoder);
                    }
                }
                return eRetVal;
            }
        }

        /// <summary>
        /// The ids of the encoders logged in.
        /// </summary>
        public static ArrayList EncoderGetAllLoggedIn(ulong ulSessionTicket)
        {
            lock (s_Lock)
            {
                ArrayList alEncoders = new ArrayList();
                if (!CheckTicket(ulSessionTicket, true))
                {
                    // Empty rather than null for a bad ticket, the same as when no encoder is
                    // logged in.
                    return alEncoders;
                }
                foreach (MonitoredObject obj in s_Objects)
                {
                    if (obj.ClientType == EVVETIATools.eClientType.EncoderClient && obj.IsLoggedIn)
                    {
                        // Holds each encoder's ClientID, boxed as ulong.
                        alEncoders.Add(obj.ClientID);
                    }
                }
                return alEncoders;
            }
        }
        #endregion
    }
}
