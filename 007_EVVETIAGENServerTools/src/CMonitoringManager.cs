/*
 * Exposes the monitoring operations of MonitoringManager (login and logout, session tickets,
 * heartbeats, client, object, encoder and transaction status) through one class derived from
 * CMarshalByRefObjectBase. Nearly every public method follows one pattern: it passes its arguments
 * unchanged to a MonitoringManager member, usually of the same name, and catches any exception.
 * The exception is logged with LogEvent.LogError and a fallback value is returned (false, Failed,
 * none, 0, an empty string or null), so callers must read the return value to detect failure. The
 * class has no fields, so all shared state lives behind MonitoringManager, including any current
 * position used by GetFirst and GetNext. Login takes the session ticket by ref, and most later
 * calls take that ticket as their last argument.
 */
using System;
using System.Collections;
using System.Data;
using EVVETIA.GEN.Tools;

namespace EVVETIA.GEN.Server.Tools
{
    /// <summary>
    /// Every method here is stateless. Calling the same method twice, or in any order, simply
    /// forwards twice, and any ordering rules are enforced by MonitoringManager, not here.
    /// </summary>
    public class CMonitoringManager : CMarshalByRefObjectBase
    {
        /// <summary>
        /// Returns true only when MonitoringManager.SetEventLog returned without throwing. False
        /// means an exception was caught and logged, and the caller cannot tell whether the log
        /// setting took effect.
        /// </summary>
        public bool SetEventLog(EVVETIA.GEN.Tools.LogMessages EventLog)
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.SetEventLog(EventLog);
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return bRetVal;
        }
        /// <summary>
        /// Forwards to SetActiveSound, a name that differs from this method's own name, so search
        /// for that name when tracing the call. The result follows the same rule: true unless the
        /// call threw.
        /// </summary>
        public bool SetActivateSound(bool val)        
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.SetActiveSound(val);
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return bRetVal;
        }
        /// <summary>
        /// The timeout value is not checked here, so zero or a negative number reaches
        /// MonitoringManager unchanged. The result is true unless the call threw.
        /// </summary>
        public bool SetWebClientHeartbeatTimeout(int val)
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.SetWebClientHeartbeatTimeout(val);
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// Passes the flag straight through. The result reports only whether the call threw, not
        /// what notification behaviour is now active.
        /// </summary>
        public bool NotifyMMClientsOnEvent(bool bVal)
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.NotifyMMClientsOnEvent(bVal);
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// Start and Stop form a pair, but this class keeps no record of whether the thread is
        /// running. Calling Start twice, or Stop before Start, goes straight through, and any
        /// resulting exception is turned into false.
        /// </summary>
        public bool StartSendToSubscriberThread()
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.StartSendToSubscriberThread();
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// Mirrors StartSendToSubscriberThread. True means only that
        /// MonitoringManager.StopSendToSubscriberThread returned without throwing.
        /// </summary>
        public bool StopSendToSubscriberThread()
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.StopSendToSubscriberThread();
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// The cycle count is forwarded without a range check, so zero or a negative value is
        /// accepted here. It returns false only when the callee throws.
        /// </summary>
        public bool SetNumberOfCyclesBeforeCleaning(int val)
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.SetNumberOfCyclesBeforeCleaning(val);
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// The minute count is forwarded as is. For example, a value of 0 is passed through
        /// unchanged, and this method does not interpret it.
        /// </summary>
        public bool SetTicketExpiryTimeMinutes(int val)
        {
            bool bRetVal = false;
            try
            {
                MonitoringManager.SetTicketExpiryTimeMinutes(val);
                bRetVal = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// A call with just the ticket binds to this overload, not to the two-argument one. C#
        /// prefers a candidate that needs no default value filled in. Both routes end in the check
        /// that updates the ticket's timer.
        /// </summary>
        public bool ValidateSessionTicket(ulong ulSessionTicket)
        {
            return ValidateSessionTicket(ulSessionTicket, true);
        }

        /// <summary>
        /// When updateTimer is true, this calls ValidateSessionTicket; when it is false, it calls
        /// ValidateSessionTicketWithNoUpdate. If either call throws, the result stays false, so a
        /// failing check looks the same to the caller as an invalid ticket.
        /// </summary>
        public bool ValidateSessionTicket(ulong ulSessionTicket, bool updateTimer = true)
        {
            bool bRetVal = false;
            try
            {
                if (updateTimer)
                {
                    bRetVal = MonitoringManager.ValidateSessionTicket(ulSessionTicket);
                }
                else
                {
                    bRetVal = MonitoringManager.ValidateSessionTicketWithNoUpdate(ulSessionTicket);
                }
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }
            return bRetVal;
        }

        /// <summary>
        /// Returns nothing, so a failure to start the watchdog timer is only logged and the caller
        /// cannot detect it.
        /// </summary>
        public void StartCheckSendEventToMonitoringManagerThreadWatchdogTimer()
        {
            try
            {
                MonitoringManager.StartCheckSendEventToMonitoringManagerThreadWatchdogTimer();
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

        }
        
        /// <summary>
        /// Like the watchdog starter, any exception is logged and swallowed. The caller gets no
        /// signal either way.
        /// </summary>
        public void StartHeartbeatChecker()
        {
            try
            {
                MonitoringManager.StartHeartbeatChecker();
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

        }
        
        /// <summary>
        /// Returns 0 when the call throws, so by the return value alone a caller cannot tell a
        /// failure from a ticket whose value is 0.
        /// </summary>
        public ulong GetServerSessionTicket()
        {
            ulong ulRetVal = 0;

            try
            {
                ulRetVal = MonitoringManager.GetServerSessionTicket();
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// The result starts as Failed and is replaced only if the call returns normally. Because
        /// the ticket is passed by ref, any value MonitoringManager wrote to it before throwing
        /// stays in the caller's variable.
        /// </summary>
        public EVVETIATools.eMonRetCodes Login(ulong clientId, string workstation, EVVETIATools.eClientType clientType, ref ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.Login(clientId, workstation, clientType, ref ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// This extended login also carries the application type, client name and session ID. Its
        /// fallback and ref-ticket behaviour match the shorter overload.
        /// </summary>
        public EVVETIATools.eMonRetCodes Login(ulong clientId, string workstation, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string clientName, string sessionID, ref ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.Login(clientId, workstation, clientType, winAppType, clientName, sessionID, ref ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Returns Failed when the call throws. Otherwise it returns MonitoringManager's own code
        /// unchanged.
        /// </summary>
        public EVVETIATools.eMonRetCodes Logout(ulong clientId, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.Logout(clientId, clientType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// This overload adds the application type. Note that the parameter here is spelled
        /// clientID, while the shorter overload uses clientId; both are passed positionally.
        /// </summary>
        public EVVETIATools.eMonRetCodes Logout(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.Logout(clientID, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Needs no session ticket, unlike Logout. The call is keyed only by client ID, client type
        /// and application type.
        /// </summary>
        public EVVETIATools.eMonRetCodes LogoutAutomatic(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.LogoutAutomatic(clientID, clientType, winAppType);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Delegates to the three-argument MonitoringManager.LogoutAutomatic with eWinAppType.none.
        /// So LogoutAutomatic(id, type) behaves as LogoutAutomatic(id, type, none).
        /// </summary>
        public EVVETIATools.eMonRetCodes LogoutAutomatic(ulong clientID, EVVETIATools.eClientType clientType)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.LogoutAutomatic(clientID, clientType, EVVETIATools.eWinAppType.none);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Returns a ulong and also passes the ticket by ref. On an exception the return value is
        /// 0, while the ref ticket keeps whatever the callee left in it.
        /// </summary>
        public ulong GetClientSessionTicket(ulong clientID, EVVETIATools.eClientType clientType, ref ulong ulSessionTicket)
        {
            ulong ulRetVal = 0;

            try
            {
                ulRetVal = MonitoringManager.GetClientSessionTicket(clientID, clientType, ref ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// Same as the shorter overload, with the application type added. The fallback return value
        /// is again 0.
        /// </summary>
        public ulong GetClientSessionTicket(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ref ulong ulSessionTicket)
        {
            ulong ulRetVal = 0;

            try
            {
                ulRetVal = MonitoringManager.GetClientSessionTicket(clientID, clientType, winAppType, ref ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// Unlike most methods here, the fallback is default(eMonRetCodes). That is the enum member
        /// with numeric value 0, which need not be Failed, so a failed heartbeat returns whatever
        /// that zero member is.
        /// </summary>
        public EVVETIATools.eMonRetCodes ClientSignalHeartbeat(ulong clientID, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = default(EVVETIATools.eMonRetCodes);

            try
            {
                eRetVal = MonitoringManager.ClientSignalHeartbeat(clientID, clientType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// The session ID is forwarded alongside the ticket. The fallback is again the zero value
        /// of eMonRetCodes, not Failed.
        /// </summary>
        public EVVETIATools.eMonRetCodes ClientSignalHeartbeat(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sessionID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = default(EVVETIATools.eMonRetCodes);

            try
            {
                eRetVal = MonitoringManager.ClientSignalHeartbeat(clientID, clientType, winAppType, sessionID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// There is no fixed fallback. After logging, the catch block calls
        /// MonitoringManager.GetTDateTime with the same ticket, outside any try, so if that call
        /// also throws, the exception reaches the caller.
        /// </summary>
        public DateTime GetLastLoginDateTime(ulong clientID, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            DateTime dtRetVal;

            try
            {
                dtRetVal = MonitoringManager.GetLastLoginDateTime(clientID, clientType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
                // This fallback is computed after the first failure has been logged. Its own
                // failure is not caught here.
                dtRetVal = MonitoringManager.GetTDateTime(ulSessionTicket);
            }

            return dtRetVal;
        }

        /// <summary>
        /// Same fallback path as the three-argument overload. The catch block uses GetTDateTime,
        /// and any exception it throws propagates.
        /// </summary>
        public DateTime GetLastLoginDateTime(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            DateTime dtRetVal;

            try
            {
                dtRetVal = MonitoringManager.GetLastLoginDateTime(clientID, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
                dtRetVal = MonitoringManager.GetTDateTime(ulSessionTicket);
            }

            return dtRetVal;
        }

        /// <summary>
        /// Mirrors GetLastLoginDateTime. When the logout time cannot be read, the value from
        /// GetTDateTime for the ticket is returned instead.
        /// </summary>
        public DateTime GetLastLogoutDateTime(ulong clientID, EVVETIATools.eClientType clientType, ulong ulSessionTicket)
        {
            DateTime dtRetVal;

            try
            {
                dtRetVal = MonitoringManager.GetLastLogoutDateTime(clientID, clientType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
                dtRetVal = MonitoringManager.GetTDateTime(ulSessionTicket);
            }

            return dtRetVal;
        }

        /// <summary>
        /// This overload adds the application type. The fallback and propagation rules are the same
        /// as the other date getters.
        /// </summary>
        public DateTime GetLastLogoutDateTime(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            DateTime dtRetVal;

            try
            {
                dtRetVal = MonitoringManager.GetLastLogoutDateTime(clientID, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
                dtRetVal = MonitoringManager.GetTDateTime(ulSessionTicket);
            }

            return dtRetVal;
        }

        /// <summary>
        /// The catch block repeats the exact call that just failed. A second exception is not
        /// caught and propagates to the caller.
        /// </summary>
        public DateTime GetTDateTime(ulong ulSessionTicket)
        {
            DateTime dtRetVal;

            try
            {
                dtRetVal = MonitoringManager.GetTDateTime(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
                dtRetVal = MonitoringManager.GetTDateTime(ulSessionTicket);
            }

            return dtRetVal;
        }

        /// <summary>
        /// The result defaults to eClientStatus.none and is kept if the call throws.
        /// </summary>
        public EVVETIATools.eClientStatus GetClientStatus(ulong ulSessionTicket)
        {
            EVVETIATools.eClientStatus eRetVal = EVVETIATools.eClientStatus.none;

            try
            {
                eRetVal = MonitoringManager.GetClientStatus(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// The return value and retStatus are separate outputs. On failure the return is
        /// eClientStatus.none cast to ulong, and retStatus keeps any value the callee assigned
        /// before throwing, because ref writes go straight to the caller's variable.
        /// </summary>
        public ulong GetClientStatus(ulong clientId, ref long retStatus, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            ulong ulRetVal = (ulong)EVVETIATools.eClientStatus.none;

            try
            {
                ulRetVal = MonitoringManager.GetClientStatus(clientId, ref retStatus, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }
        /// <summary>
        /// This overload has no application type and no ref status. Its fallback is the same casted
        /// none value.
        /// </summary>
        public ulong GetClientStatus(ulong clientId, EVVETIATools.eClientType clientType,  ulong ulSessionTicket)
        {
            ulong ulRetVal = (ulong)EVVETIATools.eClientStatus.none;

            try
            {
                ulRetVal = MonitoringManager.GetClientStatus(clientId, clientType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// Four values come back through ref parameters as well as the return value. The fallback
        /// return reuses the cast of eClientStatus.none, and any ref values already written before
        /// an exception stay set.
        /// </summary>
        public ulong GetEncoderStatus(ulong encoderId, ref long retStatus, ref string ReqComputerName, ref string RequesterName, ref bool DoesEncoderNeedCleaning, ulong ulSessionTicket)
        {
            ulong ulRetVal = (ulong)EVVETIATools.eClientStatus.none;

            try
            {
                ulRetVal = MonitoringManager.GetEncoderStatus(encoderId, ref retStatus, ref ReqComputerName, ref RequesterName, ref DoesEncoderNeedCleaning, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// The result defaults to eObjStatus.none and is kept if the call throws.
        /// </summary>
        public EVVETIATools.eObjStatus GetObjectStatus(ulong ulSessionTicket)
        {
            EVVETIATools.eObjStatus eRetVal = EVVETIATools.eObjStatus.none;

            try
            {
                eRetVal = MonitoringManager.GetObjectStatus(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Returns eClientType.none when the call throws.
        /// </summary>
        public EVVETIATools.eClientType GetClientType(ulong ulSessionTicket)
        {
            EVVETIATools.eClientType eRetVal = EVVETIATools.eClientType.none;

            try
            {
                eRetVal = MonitoringManager.GetClientType(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Returns an empty string on failure, so callers cannot tell a failed lookup from an empty
        /// message.
        /// </summary>
        public string GetClientStatusMessage(EVVETIATools.eClientStatus eStatus, ulong ulSessionTicket)
        {
            string sRetVal = string.Empty;

            try
            {
                sRetVal = MonitoringManager.GetClientStatusMessage(eStatus, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return sRetVal;
        }

        /// <summary>
        /// Like GetClientStatusMessage, the fallback is string.Empty.
        /// </summary>
        public string GetMonRetCodesMessage(EVVETIATools.eMonRetCodes eCode, ulong ulSessionTicket)
        {
            string sRetVal = string.Empty;

            try
            {
                sRetVal = MonitoringManager.GetMonRetCodesMessage(eCode, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return sRetVal;
        }

        /// <summary>
        /// This lookup is keyed by client, type and application type plus the ticket. It returns
        /// string.Empty if the call throws.
        /// </summary>
        public string GetExtraInfo(ulong clientID, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            string sRetVal = string.Empty;

            try
            {
                sRetVal = MonitoringManager.GetExtraInfo(clientID, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return sRetVal;
        }

        /// <summary>
        /// Returns eWinAppType.none if the call throws.
        /// </summary>
        public EVVETIATools.eWinAppType GetWinAppType(ulong ulSessionTicket)
        {
            EVVETIATools.eWinAppType eRetVal = EVVETIATools.eWinAppType.none;

            try
            {
                eRetVal = MonitoringManager.GetWinAppType(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// Forwards to GetObjectStatusMessage, a different name from this method. The fallback is
        /// an empty string.
        /// </summary>
        public string GetObjStatusMessage(EVVETIATools.eObjStatus objStatus, ulong ulSessionTicket)
        {
            string sMessage = string.Empty;

            try
            {
                sMessage = MonitoringManager.GetObjectStatusMessage(objStatus, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return sMessage;
        }

        /// <summary>
        /// Returns 0 on failure, the same value as when no clients are logged in.
        /// </summary>
        public int GetLoggedClientQty(ulong ulSessionTicket)
        {
            int iRetVal = 0;

            try
            {
                iRetVal = MonitoringManager.GetLoggedClientQty(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return iRetVal;
        }

 
        /// <summary>
        /// The result starts as Failed. Otherwise it is the code returned by
        /// MonitoringManager.ClientCloseRequest.
        /// </summary>
        public EVVETIATools.eMonRetCodes ClientCloseRequest(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.ClientCloseRequest(clientId, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Same shape as ClientCloseRequest, including the Failed fallback.
        /// </summary>
        public EVVETIATools.eMonRetCodes ClientUnavailable(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.ClientUnavailable(clientId, clientType, winAppType, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Returns 0 when the call throws.
        /// </summary>
        public ulong GetObjectID(ulong ulSessionTicket)
        {
            ulong ulRetVal = 0;

            try
            {
                ulRetVal = MonitoringManager.GetObjectID(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// Returns null on failure, so callers must check for null before reading rows.
        /// </summary>
        public DataTable GetMonObjectList(ulong ulSessionTicket)
        {
            DataTable dtRetVal = null;

            try
            {
                dtRetVal = MonitoringManager.GetMonObjectList(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return dtRetVal;
        }

        /// <summary>
        /// GetFirst and GetNext take only the ticket and this class keeps no cursor. Any position
        /// they advance is held by MonitoringManager. Both return Failed if the call throws.
        /// </summary>
        public EVVETIATools.eMonRetCodes GetFirst(ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.GetFirst(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// The return code is the only way to detect the end of the sequence or a failure.
        /// </summary>
        public EVVETIATools.eMonRetCodes GetNext(ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.GetNext(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Returns eTransStatus.none if the call throws.
        /// </summary>
        public EVVETIATools.eTransStatus GetTransactionStatus(ulong ulSessionTicket)
        {
            EVVETIATools.eTransStatus eRetVal = EVVETIATools.eTransStatus.none;

            try
            {
                eRetVal = MonitoringManager.GetTransactionStatus(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// This overload asks for a specific transaction by TransID. Its fallback is
        /// eTransStatus.none.
        /// </summary>
        public EVVETIATools.eTransStatus GetTransactionStatus(long TransID, ulong ulSessionTicket)
        {
            EVVETIATools.eTransStatus eRetVal = EVVETIATools.eTransStatus.none;

            try
            {
                eRetVal = MonitoringManager.GetTransactionStatus(TransID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// The result starts as Failed. The status value is forwarded without checking.
        /// </summary>
        public EVVETIATools.eMonRetCodes SetTransactionStatus(long TransID, EVVETIATools.eTransStatus transStatus, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.SetTransactionStatus(TransID, transStatus, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// All eight arguments, including the CleanEncoder flag and the requester names, are
        /// forwarded unchanged. The result is Failed if the call throws.
        /// </summary>
        public EVVETIATools.eMonRetCodes ClientRequestEncoder(ulong clientId, EVVETIATools.eClientType clientType, ulong EncID,
            long TransID, string ReqComputerName, string RequesterName, bool CleanEncoder, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.ClientRequestEncoder(clientId, clientType, EncID, TransID, ReqComputerName, RequesterName, CleanEncoder, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        #region CWU
        /// <summary>
        /// Keyed by a session ID string rather than a ticket. The result is Failed if the call
        /// throws.
        /// </summary>
        public EVVETIATools.eMonRetCodes PauseHeartbeat(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sSessionID)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.PauseHeartbeat(clientId, clientType, winAppType, sSessionID);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// The counterpart of PauseHeartbeat, with the same arguments and the same Failed fallback.
        /// </summary>
        public EVVETIATools.eMonRetCodes ResumeHeartbeat(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType, string sSessionID)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.ResumeHeartbeat(clientId, clientType, winAppType, sSessionID);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Identified by workstation name plus ticket, not by client ID.
        /// </summary>
        public EVVETIATools.eMonRetCodes PMSBatchSignalHeartbeat(string sWorkstationName, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.PMSBatchSignalHeartbeat(sWorkstationName, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// Same shape as PMSBatchSignalHeartbeat, but forwards to the encoder batch heartbeat.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderBatchSignalHeartbeat(string sWorkstationName, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderBatchSignalHeartbeat(sWorkstationName, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// The encoder state setters in this region all take an encoder ID and return Failed if the
        /// call throws.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsFaulty(ulong EncID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsFaulty(EncID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// Passes both the encoder ID and the transaction ID, so the state is tied to one
        /// transaction.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsProcessingRequest(ulong EncID, long pTransID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsProcessingRequest(EncID, pTransID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// This is the only encoder state call here that takes no session ticket.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsStarting(ulong EncID)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsStarting(EncID);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// Forwards the encoder ID and ticket unchanged.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsBusy(ulong EncID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsBusy(EncID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// Same shape as EncoderIsBusy.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsProcessingData(ulong EncID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsProcessingData(EncID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        /// <summary>
        /// The count of cycles since the last cleaning is forwarded without a range check.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsReadyToEncode(ulong EncID, int CyclesSinceLastCleaning, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsReadyToEncode(EncID, CyclesSinceLastCleaning, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        #endregion CWU

        /// <summary>
        /// Takes no session ticket. Returns 0 if the call throws.
        /// </summary>
        public ulong GetTransactionId(ulong clientId, EVVETIATools.eClientType clientType, EVVETIATools.eWinAppType winAppType)
        {
            ulong ulRetVal = 0;

            try
            {
                ulRetVal = MonitoringManager.GetTransactionId(clientId, clientType, winAppType);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return ulRetVal;
        }

        /// <summary>
        /// Returns null on failure, as distinct from an empty list. The element type of the
        /// ArrayList is decided by MonitoringManager.
        /// </summary>
        public ArrayList EncoderGetAllLoggedIn(ulong ulSessionTicket)
        {
            ArrayList alRetVal = null;

            try
            {
                alRetVal = MonitoringManager.EncoderGetAllLoggedIn(ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return alRetVal;
        }

        #region QMS

        /// <summary>
        /// The encoder ID here is a long, while the encoder calls in the CWU region take a ulong.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsProcessingRequestRemoveCard(long EncID, long pTransID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsProcessingRequestRemoveCard(EncID, pTransID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }

        /// <summary>
        /// Like EncoderIsProcessingRequestRemoveCard, this takes a long encoder ID and returns
        /// Failed if the call throws.
        /// </summary>
        public EVVETIATools.eMonRetCodes EncoderIsProcessingCardReadingEncodingStarted(long EncID, long pTransID, ulong ulSessionTicket)
        {
            EVVETIATools.eMonRetCodes eRetVal = EVVETIATools.eMonRetCodes.Failed;

            try
            {
                eRetVal = MonitoringManager.EncoderIsProcessingCardReadingEncodingStarted(EncID, pTransID, ulSessionTicket);
            }
            catch (Exception e)
            {
                LogEvent.LogError(e);
            }

            return eRetVal;
        }
        #endregion QMS
    }
}
