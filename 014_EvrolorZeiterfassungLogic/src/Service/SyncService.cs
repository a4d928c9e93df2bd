/*
 * Runs scheduled plausibility checks of employees' work-day data and stores a message for each
 * issue found. Two passes exist: a short-term pass over the span since each employee's last day
 * check, and a nightly pass over whole days since the last night check. Both take all visible
 * users, load their day data for the span, skip days outside the employment, and verify each
 * remaining day. A pass records its new check time per employee only after all of that employee's
 * days are processed.
 */
using System;
using System.Text;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Common;
using EvroLor.Utils.Data.BL;
using System.Linq;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class SyncService
    {
        public static void CheckIssuesAndCreateMessagesShortTerm(DateTimeOffset zeitpunkt)
        {
            var globalCache = GlobalCache.Instance;
            // Refreshes the global settings in the shared GlobalCache before any user is checked,
            // using id 0 with KontextTyp.Global.
            globalCache.GlobaleEinstellungen = (Data.Einstellungen.GlobaleEinstellungen)EinstellungenService.ErmittleEinstellungen(0, KontextTyp.Global, false, false);

            List<User> allUsers = MitarbeiterService.GetVisibleUsers();
            // The closing time in this log line uses zeitpunkt's own offset, while the opening
            // time is converted to local time.
            AppLogManager.Info("##### Prüfung der Ereignisse für " + zeitpunkt.ToLocalTime().ToString() + " bis " + zeitpunkt.Hour + ":" + zeitpunkt.Minute + " Uhr ...");

            foreach (User user in allUsers)
            {
                // The span for this user starts at the time stored by the previous short-term
                // pass.
                DateTimeOffset letzteTagpruefung = EinstellungenService.GetLetzteTagpruefungFuerMitarbeiter(user.ID);
                // Appends "in" for any gender other than male, giving the feminine form of the
                // German word.
                AppLogManager.Info("Prüfung der Ereignisse für Mitarbeiter" + (user.Gender != Gender.Male ? "in" : "") + " " + user.FullName + " zw. " + letzteTagpruefung.ToLocalTime().ToString() + " und " + zeitpunkt.ToLocalTime().ToString()
                    );

                var tableData = ArbeitstagService.GetWorkDayDataForTimeIntervalShortTerm(user, letzteTagpruefung, zeitpunkt, true);

                foreach (var day in tableData)
                {
                    // Days on which the user is not employed are skipped, so they produce no
                    // messages.
                    if (user.CheckEmployment(day.Date.Date))
                    {
                        IEnumerable<TimeTableIssue> dayIssues = ArbeitstagService.VerifyDayDataShortTerm(day);
                        // Count() enumerates the issue sequence here, and the loop below
                        // enumerates it again.
                        if (dayIssues.Count() > 0)
                        {
                            AppLogManager.Info(string.Format("For {0} {1} dayIssues found ", day.Date.Date.ToShortDateString(), dayIssues.Count()));
                        }
                        foreach (TimeTableDayIssue issue in dayIssues)
                        {
                            // A message is inserted only while
                            // GlobalCache.Instance.TempZeitstempel is non-null, and the value is
                            // cleared right after each insert.
                            if (GlobalCache.Instance.TempZeitstempel != null)
                            {
                                new TimeTableDay();
                                MessageService.InsertMessage(ZeitstempelService.CreateIssueNotificationMessage(issue, day.Date, user, MessageType.Undefined));
                                GlobalCache.Instance.TempZeitstempel = null;
                            }
                        }
                    }
                }

                // Prüfung abgeschlossen: Speichere Tagesprüfung
                EinstellungenService.LetzteTagpruefungSpeichern(user.ID, zeitpunkt);
            }
        }

        public static void CheckIssuesAndCreateMessages(DateTimeOffset tag)
        {
            List<User> allUsers = MitarbeiterService.GetVisibleUsers();
            foreach (User user in allUsers)
            {
                DateTimeOffset letzteNachtpruefung = EinstellungenService.GetLetzteNachtpruefungFuerMitarbeiter(user.ID);
                bool isNachtpruefungNotwendig = false;
                // MinValue means no night check has been stored yet, so a check is always needed.
                if (letzteNachtpruefung > DateTimeOffset.MinValue)
                {
                    // Builds 23:59:59.999 of the last check's day in its own offset. For a last
                    // check on some day at 02:00, a tag on the next day lies after this point and
                    // triggers a check, while a tag later that same day does not.
                    DateTimeOffset endOfLetztePruefung = new DateTimeOffset(letzteNachtpruefung.Year, letzteNachtpruefung.Month, letzteNachtpruefung.Day, 23, 59, 59, 999, letzteNachtpruefung.Offset);
                    if (endOfLetztePruefung < tag)
                        isNachtpruefungNotwendig = true;
                }
                else
                    isNachtpruefungNotwendig = true;

                if (isNachtpruefungNotwendig)
                {
                    var AppLogText = new StringBuilder("Prüfung der Tagesereignisse für " + user.FullName + " ist notwendig. Letzte Prüfung fand");
                    List<TimeTableDay> tableData;
                    if (letzteNachtpruefung == DateTimeOffset.MinValue)
                        AppLogText.Append(" noch nie statt.");
                    else
                        AppLogText.Append(" statt am '" + letzteNachtpruefung + "'.");
                    AppLogManager.Info(AppLogText.ToString());

                    // After a previous check, every day from the day after the last check up to
                    // the given day is read.
                    if (letzteNachtpruefung > DateTimeOffset.MinValue)
                        tableData = ArbeitstagService.GetWorkDayDataForTimeInterval(user, letzteNachtpruefung.ToLocalTime().AddDays(1).GetStartOfDateWithOffset(), tag.GetEndOfDateWithOffset(), true);
                    // Seit Beginn des Projektes bis heute - wenn Nachtprüfung noch nie stattgefunden hat
                    else
                        tableData = ArbeitstagService.GetWorkDayDataForTimeInterval(user, DateTimeOffset.MinValue.AddDays(1).GetStartOfDateWithOffset(), tag.GetEndOfDateWithOffset(), true);

                    foreach (var day in tableData)
                    {
                        if (user.CheckEmployment(day.Date.Date))
                        {
                            IEnumerable<TimeTableDayIssue> dayIssues = ArbeitstagService.VerifyDayData(day);
                            foreach (TimeTableDayIssue issue in dayIssues)
                            {
                                AppLogManager.Info("Prüfung der Tagesereignisse ergab folgenden Fund: " + issue.ToString() + " (" + day.Date.ToString() + ":" + user.FullName + ")");
                                MessageService.InsertMessage(ZeitstempelService.CreateIssueNotificationMessage(issue, day.Date, user, MessageType.Undefined));
                            }
                        }
                    }

                    // Prüfung abgeschlossen: Speichere Tagesprüfung
                    EinstellungenService.LetzteNachtpruefungSpeichern(user.ID, tag);
                }
            }
        }
    }
}
