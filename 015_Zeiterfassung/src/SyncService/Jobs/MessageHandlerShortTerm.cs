using System;
using System.Collections.Generic;
using System.Reflection;

using Evrolor.Zeiterfassung.Logic;
using Evrolor.Zeiterfassung.Data;

using EvrolorService = Evrolor.Zeiterfassung.Logic.SingletonBusinessFacade;
using Quartz;
using Common.Logging;

namespace Zeiterfassung.SyncService.Jobs
{
    public class MessageHandlerShortTerm : AbstractMessageHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public override void Execute(IJobExecutionContext context)
        {
            Log.Info("#### MessageHandlerShortTerm ...");
            try
            {
                // 1.) Erkennen von fehlenden Eintriegen und erzeugen der Nachrichten in die Message-Table
                LoginInfo li = null;
                // Runs without a login context, so li is always null here.
                CheckIssuesAndCreateMessagesShortTerm(li); 

                // Fetched after the check, so messages created just above are sent in this same
                // run.
                IEnumerable<TimeTableMessage> l = EvrolorService.Instance.GetPendingShortTermMessages();

                foreach (TimeTableMessage msg in l)
                {
                    // A failing message is only logged, and the loop goes on with the next one.
                    try
                    {
                        // roleplayer: user or leader
                        if (msg.RecipientParty.UserID.HasValue)
                        {
                            User user = EvrolorService.Instance.GetUserByID(msg.RecipientParty.UserID.Value);

                            if      (msg.RecipientParty.Type == MessagePartyType.AllLeadersForUser)
                                ProcessMsg4AllLeadersForUser(msg, user);
                            
                            else if (msg.RecipientParty.Type == MessagePartyType.FirstLeaderForUser)
                                ProcessMsg4FirstLeaderForUser(msg, user);
                            
                            else if (msg.RecipientParty.Type == MessagePartyType.User)
                                ProcessMsg4User(msg, user);
                            
                                else
                                Log.Warn("Achtung! Sonstige RecipientParty-Typen sind noch nicht implementiert.");

                            Log.Info(" Nachrichten versendet und Message '" + msg.ID + "' als erledigt gekennzeichnet.");
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.Error(" Fehler in Verarbeitung der Nachricht " + msg.ID + ".");
                        Log.Error(" Error: " + ex.Message);
                    }
                }

                Log.Info("#### MessageHandlerShortTerm executed.");
            }
            catch (Exception x)
            {
                // The error is logged and not rethrown, so Quartz does not see the run as failed.
                // A failing check also stops all sending for this run.
                Log.Error("#### MessageHandlerShortTerm failed.");
                Log.Error("Error: " + x.Message);
            }
        }
        
        private void CheckIssuesAndCreateMessagesShortTerm(LoginInfo li)
        {

            // Current local time with its UTC offset, used as the reference time for the check.
            DateTimeOffset opornow = new DateTimeOffset(DateTimeOffset.Now.DateTime, DateTimeOffset.Now.Offset);
            EvrolorService.Instance.CheckIssuesAndCreateMessagesShortTerm(li, opornow);
        }
    }
}
