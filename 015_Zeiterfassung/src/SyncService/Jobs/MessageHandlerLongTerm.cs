/*
 * Runs as a scheduled Quartz job in two phases. First it imports timestamp data from the
 * configured import directory and runs the issue check once per imported timestamp. Then, from a
 * finally block so it happens even when the import throws, it inserts automatic worktimes for
 * every visible user, checks issues for the moment one day back and sends pending long-term
 * messages. Each message goes to a ProcessMsg4 handler chosen by its recipient party type and is
 * marked sent only after that handler returns. Failures are logged, not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Mail;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Common.Logging;
using Quartz;
using Evrolor.Zeiterfassung.Data.Import;

namespace Zeiterfassung.SyncService.Jobs
{
    public class MessageHandlerLongTerm : AbstractMessageHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        
        public override void Execute(IJobExecutionContext context)
        {
            Log.Debug("#### MessageHandlerLongTerm ...");

            try
            {
                //***Import:
                String importDir = Zeiterfassung.SyncServiceConfig.Settings.Instance.ImportDir;

                // ImportBySync reads the import directory; its zeitstempel collection is keyed by
                // the imported timestamps, which drive the per-timestamp checks below.
                ImportSyncInfo importSyncInfo = SingletonBusinessFacade.Instance.ImportBySync(importDir);
    
                Log.Debug(" ### Import der Zeitstempel ... " + (importSyncInfo.zeitstempel.Count() > 0 ? importSyncInfo.zeitstempel.Count() + "gefunden" : "keine gefunden"));
                LoginInfo li = null;
                // Each distinct timestamp key triggers one issue check; li stays null, so every
                // check gets a null LoginInfo.
                foreach (DateTimeOffset timestamp in importSyncInfo.zeitstempel.Keys)
                {
                    CheckIssuesAndCreateMessagesLongTerm(li, timestamp);
                }
                if (importSyncInfo.zeitstempel.Count() > 0)
                {
                    Log.Debug(" ### Import der Zeitstempel abgeschlossen.");
                }
            }
            catch (Exception ex)
            {
                Log.Error("Error: " + ex.Message);
            }
            finally
            {
                //***Verarbeitung von automatischen Buchungen und Nachrichten:
                //von date time an soll er die prüfungen und nachrichten abschicken
                try
                {
                    // Automatic worktimes are inserted before the issue check, so bookings created
                    // here already exist when the check for the previous day runs.
                    InsertingAutomaticWorktimesAllUsers();
                    // The check date is the current moment minus one day, e.g. a run at 08:15
                    // checks 08:15 of the previous day.
                    DateTimeOffset timestamp = DateTimeOffset.Now.AddDays(-1);

                    CheckAndMessagingAboutIssuesAllUsers(timestamp);

                    Log.Debug("#### MessageHandlerLongTerm executed.");
                }
                catch (Exception ex)
                {
                    Log.Error("#### MessageHandlerLongTerm failed.");
                    Log.Error("Error: " + ex.Message);
                }
            }

            
        }

        
        private void InsertingAutomaticWorktimesAllUsers()
        {
            List<User> users = SingletonBusinessFacade.Instance.GetVisibleUsers();
            Log.Debug("#### Automatische Arbeitszeiten für alle Mitarbeiter werden verarbeitet:");

            foreach (User user in users)
            {
                // The booking is requested for DateTime.Now and tagged with this program's
                // application description and the local IP data; the final argument is passed as
                // null.
                AutoWorktimeStatus awts = SingletonBusinessFacade.Instance.InsertAutomaticWorktime4User(DateTime.Now, user.ID, LocalSystemUtil.ApplicationInfoDescription(typeof(Program)), LocalSystemUtil.IPData(), null);
                
                // Success is logged only when Erfolgreich is set and Fehler is KEIN_FEHLER.
                // KEIN_TAGESPLAN is skipped without a log line, and so is any Fehler value not
                // listed in these branches.
                if (awts.Erfolgreich && awts.Fehler == AutoWorktimeStatusFehler.KEIN_FEHLER)
                {
                    Log.Debug(" Automatische Arbeitszeit erfasst (Zeitbuchung: ["+awts.Zeitbuchung.von.ToString("dd.MM.yyyy HH:mm:ss")+" - "+awts.Zeitbuchung.bis.ToString("dd.MM.yyyy HH:mm:ss")+"] Mitarbeiter: ["+user.FullName+ " - "+user.ID+"].");
                }
                else if (awts.Fehler == AutoWorktimeStatusFehler.VORHANDENE_EINTRAEGE)
                {
                    Log.Debug(" Für Mitarbeiter " + user.FullName + " (" + user.ID + ") konnte keine autom. Zeitbuchung generiert werden weil mind. eine Zeitbuchung/Pause an dem Tag bereits existiert.");
                }
                else if (awts.Fehler == AutoWorktimeStatusFehler.KEIN_TAGESPLAN)
                {
                }
                else if (awts.Fehler == AutoWorktimeStatusFehler.SONSTIGE_VERARBEITUNGSFEHLER)
                {
                    Log.Warn(" Es gab sonstige Verarbeitungsfehler bei Erfassung einer automatischen Zeitbuchung für Mitarbeiter " + user.FullName + " ("+user.ID+").");
                }
            }
            Log.Debug("#### Automatische Arbeitszeiten wurden verarbeitet.");
        }

        /// <summary>
        /// Creates the issue messages for the given day first, then loads all pending long-term
        /// messages and sends them one by one.
        /// </summary>
        private void CheckAndMessagingAboutIssuesAllUsers(DateTimeOffset tag)
        {
            LoginInfo li = null;
                CheckIssuesAndCreateMessagesLongTerm(li, tag);
        
                Log.Debug("##### Versenden der Nachrichten bez. Tagesereignisse");
                IEnumerable<TimeTableMessage> messages = SingletonBusinessFacade.Instance.GetPendingLongTermMessages();
                
                Log.Debug(" " + messages.ToList().Count + " Nachrichten werden verarbeitet:");
                //***Nachricht versenden:
                foreach (TimeTableMessage message in messages)
                {
                    try
                    {
                        // A message without a recipient user ID only gets a warning and is never
                        // marked sent, so it stays pending for later runs.
                        if (message.RecipientParty.UserID.HasValue)
                        {
                            User recipient = SingletonBusinessFacade.Instance.GetUserByID(message.RecipientParty.UserID.Value);

                            if (message.RecipientParty.Type == MessagePartyType.LONGTERM_ALL_FIRST_LEADERS)
                            {
                                ProcessMsg4FirstLeaderForUser(message, recipient);

                            }
                            else if (message.RecipientParty.Type == MessagePartyType.LONGTERM_ALL_LEADERS)
                            {
                                ProcessMsg4AllLeadersForUser(message, recipient);
                            }
                            else if (message.RecipientParty.Type == MessagePartyType.LONGTERM_SELECTED_USERS)
                            {

                                ProcessMsg4User(message, recipient);
                            }
                            else
                            {
                                Log.Warn(" Achtung! Entwicklungsdefizit - sonstige RecipientParty-Typen (" + message.RecipientParty.Type + ") sind noch nicht implementiert.");
                                // Only this message is skipped: later pending messages are
                                // still sent in this run and the unknown-type message stays
                                // pending.
                                continue;
                            }

                            // Reached only after one of the three handlers has returned; if a
                            // handler throws, the catch below skips this line and the message
                            // keeps no sent date.
                            SingletonBusinessFacade.Instance.SetMessageSentDate(message.ID, DateTimeOffset.Now);
                            Log.Debug(" Nachrichten versendet und Message '" + message.ID + "' als erledigt gekennzeichnet.");
                        }
                        else
                        {
                            Log.Warn(" Empfänger der Nachricht (" + message.ID + ") ist nicht definiert.");
                        }
                    }
                    catch(Exception ex)
                    {
                        // The per-message catch logs only the exception message and moves on, so
                        // one failing message does not stop the remaining ones.
                        Log.Error(" Fehler in Verarbeitung der Nachricht " + message.ID + ".");
                        Log.Error(" Error: " + ex.Message);
                    }
                }
                Log.Debug("##### Versenden der Nachrichten bez. Tagesereignisse abgeschlossen");
            
        }

        /// <summary>
        /// Thin wrapper so both phases route their issue checks through one method.
        /// </summary>
        private void CheckIssuesAndCreateMessagesLongTerm(LoginInfo li, DateTimeOffset tag)
        {
            SingletonBusinessFacade.Instance.CheckIssuesAndCreateMessages(li, tag);
        }
    }
}
