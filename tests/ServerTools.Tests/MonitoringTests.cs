/*
 * Drives CMonitoringManager through sessions, heartbeats and encoder transactions as clients and
 * encoders would. All tests share one static manager, so test parallelism is turned off for the
 * assembly, and each test takes fresh IDs from an atomic counter so it never meets another test's
 * clients. Login returns the session ticket that later calls must present, and Status reads a
 * client's state with the server's own ticket. Tests that change the ticket expiry, the heartbeat
 * timeout or the cleaning threshold reset them in finally, since the manager's settings outlive
 * each test.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using EVVETIA.GEN.Server.Tools;
using EVVETIA.GEN.Tools;
using Xunit;
using RC = EVVETIA.GEN.Tools.EVVETIATools.eMonRetCodes;
using CT = EVVETIA.GEN.Tools.EVVETIATools.eClientType;
using WT = EVVETIA.GEN.Tools.EVVETIATools.eWinAppType;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ServerTools.Tests
{
    // Sessions and monitoring, through the remotable facade the host publishes
    public class MonitoringTests
    {
        /// <summary>
        /// Static, so every test sees the same manager and the clients registered with it.
        /// </summary>
        private static readonly CMonitoringManager Monitoring = new CMonitoringManager();
        /// <summary>
        /// Starts at 1000 and only grows, so no test reuses an ID registered earlier.
        /// </summary>
        private static long s_LastId = 1000;

        private static ulong NextId()
        {
            // Interlocked keeps the IDs unique even if tests ran at the same time.
            return (ulong)Interlocked.Increment(ref s_LastId);
        }

        private static ulong Login(ulong id, CT clientType, WT winAppType = WT.none, string sessionID = "")
        {
            ulong ticket = 0;
            // The workstation "WS" + id and the name "Client " + id are the values GetExtraInfo
            // later joins; the ticket comes back through the ref argument.
            Assert.Equal(RC.Success, Monitoring.Login(id, "WS" + id, clientType, winAppType, "Client " + id, sessionID, ref ticket));
            return ticket;
        }

        private static (EVVETIATools.eClientStatus, EVVETIATools.eObjStatus) Status(ulong id, CT clientType, WT winAppType = WT.none)
        {
            long objectStatus = 0;
            // Queries with the server session ticket, so the lookup doesn't depend on the client's
            // own ticket, which may have expired.
            ulong clientStatus = Monitoring.GetClientStatus(id, ref objectStatus, clientType, winAppType, Monitoring.GetServerSessionTicket());
            return ((EVVETIATools.eClientStatus)clientStatus, (EVVETIATools.eObjStatus)objectStatus);
        }

        private static (ulong, ulong, ulong, ulong, long) EncoderAndClient(CT clientType)
        {
            ulong encoder = NextId(), client = NextId();
            // The transaction ID is a third fresh number, so it can't match a transaction from
            // another test.
            return (encoder, Login(encoder, CT.EncoderClient), client, Login(client, clientType), (long)NextId());
        }

        [Fact]
        public void ClientLogsInSignalsHeartbeatsAndLogsOut()
        {
            ulong id = NextId();
            ulong ticket = Login(id, CT.WindowsClient, WT.AccessOrganizer);
            ulong found = 0;

            Assert.True(Monitoring.ValidateSessionTicket(ticket));
            // The client's ticket can be looked up again by ID, client type and application type.
            Assert.Equal(ticket, Monitoring.GetClientSessionTicket(id, CT.WindowsClient, WT.AccessOrganizer, ref found));
            Assert.Equal(RC.Success, Monitoring.ClientSignalHeartbeat(id, CT.WindowsClient, WT.AccessOrganizer, "", ticket));
            Assert.Equal((CT.WindowsClient, WT.AccessOrganizer), (Monitoring.GetClientType(ticket), Monitoring.GetWinAppType(ticket)));
            // For ID 1001 the extra info reads "Client 1001 on WS1001".
            Assert.Equal("Client " + id + " on WS" + id, Monitoring.GetExtraInfo(id, CT.WindowsClient, WT.AccessOrganizer, ticket));
            // The count is at least one because other tests' clients may still be logged in.
            Assert.True(Monitoring.GetLoggedClientQty(ticket) >= 1);

            Assert.Equal(RC.Success, Monitoring.Logout(id, CT.WindowsClient, WT.AccessOrganizer, ticket));
            // Taken after logout, so the date queries use a ticket that is still valid.
            ulong server = Monitoring.GetServerSessionTicket();
            // Logout invalidates the ticket and sets both client and object status to LoggedOut;
            // the logout time is no earlier than the login time.
            Assert.False(Monitoring.ValidateSessionTicket(ticket));
            Assert.Equal((EVVETIATools.eClientStatus.LoggedOut, EVVETIATools.eObjStatus.LoggedOut), Status(id, CT.WindowsClient, WT.AccessOrganizer));
            Assert.True(Monitoring.GetLastLogoutDateTime(id, CT.WindowsClient, WT.AccessOrganizer, server) >= Monitoring.GetLastLoginDateTime(id, CT.WindowsClient, WT.AccessOrganizer, server));
            // A second logout finds no registered client.
            Assert.Equal(RC.ClientNotRegistered, Monitoring.Logout(id, CT.WindowsClient, WT.AccessOrganizer, ticket));
        }

        [Fact]
        public void TicketExpiresAfterTheSetMinutesAndLogsItsClientOut()
        {
            ulong id = NextId();
            ulong ticket = Login(id, CT.MUClient);
            try
            {
                // With an expiry of 0 minutes and a 20 ms wait, the ticket is already past its
                // limit.
                Monitoring.SetTicketExpiryTimeMinutes(0);
                Thread.Sleep(20);
                Assert.False(Monitoring.ValidateSessionTicket(ticket, false));
                // An expired ticket gets SessionTicketExpired, and its client is logged out with
                // object status TimedOut.
                Assert.Equal(RC.SessionTicketExpired, Monitoring.ClientSignalHeartbeat(id, CT.MUClient, ticket));
                Assert.Equal((EVVETIATools.eClientStatus.LoggedOut, EVVETIATools.eObjStatus.TimedOut), Status(id, CT.MUClient));
                // The server's own ticket stays valid under the same expiry.
                Assert.True(Monitoring.ValidateSessionTicket(Monitoring.GetServerSessionTicket()));
            }
            finally
            {
                // Resets the expiry so the other tests' tickets stay valid.
                Monitoring.SetTicketExpiryTimeMinutes(30);
            }
            // Logging in again issues a different ticket.
            ulong newTicket = Login(id, CT.MUClient);
            Assert.NotEqual(ticket, newTicket);
            Assert.True(Monitoring.ValidateSessionTicket(newTicket, false));
        }

        [Fact]
        public void TicketServesOnlyItsOwnClient()
        {
            ulong first = NextId(), second = NextId();
            ulong firstTicket = Login(first, CT.WindowsClient);
            ulong secondTicket = Login(second, CT.WindowsClient);

            // A client presenting another client's ticket is denied for both heartbeats and
            // logout.
            Assert.Equal(RC.Denied, Monitoring.ClientSignalHeartbeat(first, CT.WindowsClient, secondTicket));
            Assert.Equal(RC.Denied, Monitoring.Logout(first, CT.WindowsClient, secondTicket));
            // A heartbeat with a session ID other than the one the client logged in with is also
            // denied.
            Assert.Equal(RC.Denied, Monitoring.ClientSignalHeartbeat(second, CT.WindowsClient, WT.none, "other session", secondTicket));
            // A fresh login for the same client invalidates its earlier ticket.
            ulong again = Login(first, CT.WindowsClient);
            Assert.False(Monitoring.ValidateSessionTicket(firstTicket));
            // The server ticket can log out any client, which also invalidates that client's
            // ticket.
            Assert.Equal(RC.Success, Monitoring.Logout(first, CT.WindowsClient, Monitoring.GetServerSessionTicket()));
            Assert.False(Monitoring.ValidateSessionTicket(again));
            // Automatic logout needs no ticket; afterwards the old ticket is reported as expired.
            Assert.Equal(RC.Success, Monitoring.LogoutAutomatic(second, CT.WindowsClient));
            Assert.Equal(RC.SessionTicketExpired, Monitoring.ClientSignalHeartbeat(second, CT.WindowsClient, secondTicket));
        }

        [Fact]
        public void ClientAskedToCloseIsDeniedItsHeartbeatsAndAnUnavailableOneComesBack()
        {
            ulong closing = NextId(), unavailable = NextId();
            ulong closingTicket = Login(closing, CT.WindowsClient, WT.HotelConfigurator);
            ulong unavailableTicket = Login(unavailable, CT.WindowsClient, WT.HotelConfigurator);
            // The DBManagement client's ticket is the one used to ask the other clients to close
            // or to be marked unavailable.
            ulong admin = Login(NextId(), CT.WindowsClient, WT.DBManagement);

            // Once a close is requested, the client's heartbeats are denied and its status waits
            // for a service response.
            Assert.Equal(RC.Success, Monitoring.ClientCloseRequest(closing, CT.WindowsClient, WT.HotelConfigurator, admin));
            Assert.Equal(RC.Denied, Monitoring.ClientSignalHeartbeat(closing, CT.WindowsClient, WT.HotelConfigurator, "", closingTicket));
            Assert.Equal(EVVETIATools.eClientStatus.WaitingServiceResponse, Status(closing, CT.WindowsClient, WT.HotelConfigurator).Item1);

            // An unavailable client returns to LoggedIn with its next heartbeat.
            Assert.Equal(RC.Success, Monitoring.ClientUnavailable(unavailable, CT.WindowsClient, WT.HotelConfigurator, admin));
            Assert.Equal(EVVETIATools.eClientStatus.NotAvailable, Status(unavailable, CT.WindowsClient, WT.HotelConfigurator).Item1);
            Assert.Equal(RC.Success, Monitoring.ClientSignalHeartbeat(unavailable, CT.WindowsClient, WT.HotelConfigurator, "", unavailableTicket));
            Assert.Equal(EVVETIATools.eClientStatus.LoggedIn, Status(unavailable, CT.WindowsClient, WT.HotelConfigurator).Item1);
            // An unknown ID gets ClientNotRegistered.
            Assert.Equal(RC.ClientNotRegistered, Monitoring.ClientUnavailable(NextId(), CT.WindowsClient, WT.none, admin));
        }

        [Fact]
        public void HeartbeatCheckerLogsOutSilentWebClientsUnlessPaused()
        {
            ulong silent = NextId(), paused = NextId();
            Login(silent, CT.WebClient, WT.none, "S1");
            Login(paused, CT.WebClient, WT.none, "S2");
            // Pausing needs the session ID the client logged in with, and "S1" belongs to the
            // other client.
            Assert.Equal(RC.Denied, Monitoring.PauseHeartbeat(paused, CT.WebClient, WT.none, "S1"));
            Assert.Equal(RC.Success, Monitoring.PauseHeartbeat(paused, CT.WebClient, WT.none, "S2"));
            try
            {
                // A timeout of 0 makes every unpaused web client without a fresh heartbeat due for
                // logout at the checker's next pass.
                Monitoring.SetWebClientHeartbeatTimeout(0);
                Monitoring.StartHeartbeatChecker();
                Stopwatch waited = Stopwatch.StartNew();
                // The checker runs on its own, so the test polls every 100 ms for up to 8 seconds
                // before asserting.
                while (Status(silent, CT.WebClient).Item1 != EVVETIATools.eClientStatus.LoggedOut && waited.ElapsedMilliseconds < 8000)
                {
                    Thread.Sleep(100);
                }
                // The silent client is logged out as TimedOut, while the paused one stays logged
                // in.
                Assert.Equal((EVVETIATools.eClientStatus.LoggedOut, EVVETIATools.eObjStatus.TimedOut), Status(silent, CT.WebClient));
                Assert.Equal(EVVETIATools.eClientStatus.LoggedIn, Status(paused, CT.WebClient).Item1);
            }
            finally
            {
                // Resets the timeout and resumes the paused client so neither setting lingers into
                // later tests.
                Monitoring.SetWebClientHeartbeatTimeout(120);
                Monitoring.ResumeHeartbeat(paused, CT.WebClient, WT.none, "S2");
            }
        }

        [Fact]
        public void EncoderCarriesOutARequestedTransaction()
        {
            var (encoder, encoderTicket, client, clientTicket, transaction) = EncoderAndClient(CT.WindowsClient);

            Assert.Equal(RC.Success, Monitoring.EncoderIsStarting(encoder));
            // A starting encoder refuses requests with NotReady until it reports that it is ready.
            Assert.Equal(RC.NotReady, Monitoring.ClientRequestEncoder(client, CT.WindowsClient, encoder, transaction, "FRONT", "Desk", false, clientTicket));
            // The second argument is the encoder's cycle count, which the cleaning test shows
            // being compared with the cleaning threshold.
            Assert.Equal(RC.Success, Monitoring.EncoderIsReadyToEncode(encoder, 3, encoderTicket));
            // Processing before any request has been made gets NoRequestMade.
            Assert.Equal(RC.NoRequestMade, Monitoring.EncoderIsProcessingRequest(encoder, transaction, encoderTicket));
            Assert.Equal(RC.Success, Monitoring.ClientRequestEncoder(client, CT.WindowsClient, encoder, transaction, "FRONT", "Desk", false, clientTicket));
            // While one request is held, a second transaction is refused with
            // ResourceIsProcessingRequest.
            Assert.Equal(RC.ResourceIsProcessingRequest, Monitoring.ClientRequestEncoder(client, CT.WindowsClient, encoder, transaction + 1, "FRONT", "Desk", false, clientTicket));

            long objectStatus = 0;
            string computer = "", requester = "";
            bool cleaning = true;
            // The status shows the encoder as Ready, with the requester's computer and name and no
            // cleaning flag.
            Monitoring.GetEncoderStatus(encoder, ref objectStatus, ref computer, ref requester, ref cleaning, encoderTicket);
            Assert.Equal(((long)EVVETIATools.eObjStatus.Ready, "FRONT", "Desk", false), (objectStatus, computer, requester, cleaning));
            // The requested transaction ID is now attached to the encoder, and the client waits
            // for a service response.
            Assert.Equal((ulong)transaction, Monitoring.GetTransactionId(encoder, CT.EncoderClient, WT.none));
            Assert.Equal(EVVETIATools.eClientStatus.WaitingServiceResponse, Status(client, CT.WindowsClient).Item1);
            Assert.Equal(EVVETIATools.eTransStatus.TransCreated, Monitoring.GetTransactionStatus(clientTicket));

            // Only the transaction the encoder holds is accepted; any other ID gets
            // TransNotRegistered.
            Assert.Equal(RC.TransNotRegistered, Monitoring.EncoderIsProcessingRequest(encoder, transaction + 1, encoderTicket));
            Assert.Equal(RC.Success, Monitoring.EncoderIsProcessingRequest(encoder, transaction, encoderTicket));
            // Asking for the card to be removed moves both the transaction and the encoder status
            // to their remove-card states.
            Assert.Equal(RC.Success, Monitoring.EncoderIsProcessingRequestRemoveCard((long)encoder, transaction, encoderTicket));
            Assert.Equal(EVVETIATools.eTransStatus.TransPendingRemoveCard, Monitoring.GetTransactionStatus(transaction, clientTicket));
            Assert.Equal(EVVETIATools.eObjStatus.ProcReqRemoveCard, Status(encoder, CT.EncoderClient).Item2);

            // Completing the transaction detaches it from the encoder, whose transaction ID reads
            // 0, and returns the client to LoggedIn; an unknown ID gets TransNotRegistered.
            Assert.Equal(RC.Success, Monitoring.SetTransactionStatus(transaction, EVVETIATools.eTransStatus.TransCompletedSuccess, encoderTicket));
            Assert.Equal(0UL, Monitoring.GetTransactionId(encoder, CT.EncoderClient, WT.none));
            Assert.Equal(EVVETIATools.eClientStatus.LoggedIn, Status(client, CT.WindowsClient).Item1);
            Assert.Equal(RC.TransNotRegistered, Monitoring.SetTransactionStatus(transaction + 1, EVVETIATools.eTransStatus.TransCanceled, encoderTicket));
            // The encoder is listed among the logged-in encoders when asked with a client's
            // ticket.
            Assert.Contains(encoder, Monitoring.EncoderGetAllLoggedIn(clientTicket).Cast<ulong>());
        }

        [Fact]
        public void FaultyEncoderEndsItsTransactionInError()
        {
            var (encoder, encoderTicket, client, clientTicket, transaction) = EncoderAndClient(CT.PMSClient);
            // These setup calls aren't checked; they bring the encoder to the point of encoding a
            // request.
            Monitoring.EncoderIsReadyToEncode(encoder, 0, encoderTicket);
            Monitoring.ClientRequestEncoder(client, CT.PMSClient, encoder, transaction, "PMS", "Night audit", false, clientTicket);
            Monitoring.EncoderIsProcessingCardReadingEncodingStarted((long)encoder, transaction, encoderTicket);

            // A fault ends the running transaction with TransCompletedError and leaves the encoder
            // refusing new requests as NotReady.
            Assert.Equal(RC.Success, Monitoring.EncoderIsFaulty(encoder, encoderTicket));
            Assert.Equal(EVVETIATools.eTransStatus.TransCompletedError, Monitoring.GetTransactionStatus(transaction, clientTicket));
            Assert.Equal(RC.NotReady, Monitoring.ClientRequestEncoder(client, CT.PMSClient, encoder, transaction + 1, "PMS", "Night audit", false, clientTicket));
            // An unknown encoder ID gets EncoderNotRegistered.
            Assert.Equal(RC.EncoderNotRegistered, Monitoring.EncoderIsBusy(NextId(), clientTicket));
        }

        [Fact]
        public void EncoderDueForCleaningTakesOnlyACleaningRequest()
        {
            var (encoder, encoderTicket, client, clientTicket, transaction) = EncoderAndClient(CT.WindowsClient);
            long objectStatus = 0;
            string computer = "", requester = "";
            bool cleaning = false;
            try
            {
                // With a threshold of 100, an encoder reporting 100 cycles is flagged for
                // cleaning.
                Monitoring.SetNumberOfCyclesBeforeCleaning(100);
                Monitoring.EncoderIsReadyToEncode(encoder, 100, encoderTicket);
                Monitoring.GetEncoderStatus(encoder, ref objectStatus, ref computer, ref requester, ref cleaning, clientTicket);
                Assert.True(cleaning);
                // A flagged encoder denies an ordinary request but accepts one marked as cleaning.
                Assert.Equal(RC.Denied, Monitoring.ClientRequestEncoder(client, CT.WindowsClient, encoder, transaction, "FRONT", "Desk", false, clientTicket));
                Assert.Equal(RC.Success, Monitoring.ClientRequestEncoder(client, CT.WindowsClient, encoder, transaction, "FRONT", "Desk", true, clientTicket));
                Assert.Equal(RC.Success, Monitoring.EncoderIsProcessingRequest(encoder, transaction, encoderTicket));
                Assert.Equal(RC.Success, Monitoring.EncoderIsProcessingData(encoder, encoderTicket));
                // Reporting ready with 0 cycles after the cleaning run clears the flag, and
                // ordinary requests are accepted again.
                Assert.Equal(RC.Success, Monitoring.EncoderIsReadyToEncode(encoder, 0, encoderTicket));
                Monitoring.GetEncoderStatus(encoder, ref objectStatus, ref computer, ref requester, ref cleaning, clientTicket);
                Assert.False(cleaning);
                Assert.Equal(RC.Success, Monitoring.ClientRequestEncoder(client, CT.WindowsClient, encoder, transaction + 1, "FRONT", "Desk", false, clientTicket));
            }
            finally
            {
                // Resets the threshold to 0 so other tests' encoders aren't flagged.
                Monitoring.SetNumberOfCyclesBeforeCleaning(0);
            }
        }

        [Fact]
        public void WalkVisitsEveryMonitoredObjectOnce()
        {
            // Makes sure at least one object exists to walk.
            Login(NextId(), CT.MonitoringClient, WT.MonitoringManager);
            ulong server = Monitoring.GetServerSessionTicket();
            // The object IDs in the list's row order, which is the order the walk must follow.
            var listed = Monitoring.GetMonObjectList(server).Rows.Cast<System.Data.DataRow>().Select(row => (ulong)row["ObjectID"]).ToList();
            var walked = new System.Collections.Generic.List<ulong>();

            // GetFirst and GetNext move a position kept for the given ticket, and the loop ends at
            // the first code that isn't Success.
            for (RC rc = Monitoring.GetFirst(server); rc == RC.Success; rc = Monitoring.GetNext(server))
            {
                walked.Add(Monitoring.GetObjectID(server));
            }
            Assert.Equal(listed, walked);
            // Past the end, GetNext returns RC.none and the current object ID reads 0.
            Assert.Equal(RC.none, Monitoring.GetNext(server));
            Assert.Equal(0UL, Monitoring.GetObjectID(server));
            // An unknown ticket such as 12345 is denied.
            Assert.Equal(RC.Denied, Monitoring.GetFirst(12345));
        }
    }
}
