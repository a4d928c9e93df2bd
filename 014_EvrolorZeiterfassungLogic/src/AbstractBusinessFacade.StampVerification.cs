/*
 * Checks time stamps for consistency and records manual stamp changes for one user's time sheet.
 * The verification methods pair each start stamp with its end stamp and check that non-check-in
 * stamps fall inside an open check-in period. They work either from database lookups or from an
 * in-memory list sorted by ascending time, whichever the caller supplies. Pairing can set a
 * caller-owned overtime flag through a ref parameter. The write methods insert or edit a stamp,
 * log it as a time table action, notify the affected people, refresh the overtime shadow balance
 * and push a sync update.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.Utils.Data.BO;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Common;
using EvroLor.AbsenceManagement;

using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.Utils.Data.BL;

using Zeiterfassung.DataAccess;
using EvroLor.Utils.Data;

namespace Evrolor.Zeiterfassung.Logic
{
    public abstract partial class AbstractBusinessFacade : IBusinessFacade
    {
        /// <summary>
        /// Decides whether a new start request may be booked, based on the user's most recent
        /// check-in/out stamp. The result is false only when the request is a start with a TypeID
        /// above 1 and the first check-in/out entry found at or before it is not a start, or when
        /// no such entry exists. Requests with TypeID 0 or 1, and all end requests, pass
        /// unconditionally.
        /// </summary>
        public bool KommenBeginnZeitPrufen(TimeTableEntryRequest timestamp)
        {
            bool result = false;

            if (timestamp.TypeID > 1)
            {
                if (timestamp.IsStart)
                {
                    // The window covers whole calendar days: a request at 2nd 09:15 queries from
                    // midnight on the 1st to midnight on the 3rd, so entries from the previous
                    // evening are included.
                    DateTime startDate = timestamp.TimeStamp.Date.AddDays(-1);
                    DateTime endDate = timestamp.TimeStamp.Date.AddDays(1);
                    List<TimeTableEntry> ZeitEintraege = _databaseClient.GetTimeStampsInPeriod(timestamp.UserID, startDate, endDate).ToList();

                    // The scan stops at the first check-in/out entry not later than the request,
                    // in the order the database client returns them. If only later entries or
                    // other types are found, result stays false.
                    foreach (var item in ZeitEintraege)
                    {
                        if (item.TimeStamp <= timestamp.TimeStamp)
                        {
                            if (item.Type.ID == TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE)
                            {
                                if (item.IsStart)
                                {
                                    result = true;
                                    break;
                                }
                                else
                                {
                                    result = false; ;
                                    break;
                                }
                            }
                        }
                    }

                }
                else
                {
                    result = true;
                }

            }
            else
            {
                // Kostenstellensperre für Betrieb und Auswärts liegen nicht vor
                result = true;
            }

            return result;
        }


        /// <summary>
        /// Prüfen ob die Zeitstempel in der Zulässige Arbeitszeit liegt
        /// </summary>
        /// <param name="timestamp"></param>
        /// <returns></returns>
        public bool CheckTimeStampIsInWorkTime(TimeTableEntry timestamp, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod_Asc)
        {
            // Stays false when no earlier check-in/out stamp exists, so a project stamp before any
            // check-in is reported as outside work time.
            bool result = false;

            // Check-in/out stamps define the work period themselves, so they are never tested
            // against it.
            if (timestamp.IsCheckInOut)
            {
                result = true;
            }
            else
            {
                // The list is ascending, so LastOrDefault yields the check-in/out stamp closest
                // before this one. A stamp with the same time is excluded by the strict
                // comparison.
                ZeiterfassungZeitstempel lastStamp = ZeitstempelsInPeriod_Asc.LastOrDefault(z => (z.TimeTableTypeId == TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE) && z.TimeStamp < timestamp.TimeStamp);

                if (lastStamp != null)
                {
                    // If the day classification for the span from that check-in/out stamp to this
                    // stamp reports no working time, the stamp is dropped and the result stays
                    // false.
                    var arbeitTagtyp = ArbeitstagService.IsGehenInMaxArtbeitZeit(lastStamp, timestamp, ZeitstempelsInPeriod_Asc, timestamp.UserID, true);

                    if (arbeitTagtyp == ArbeitZeitTyp.DayHasNoArbeitszeit)
                    {
                        // wenn es ein gehen oder noch nicht abgeschlossen ist dann brauchen wir keine prüfung.
                        lastStamp = null;
                    }
                }

                if (lastStamp != null)
                {
                    // Inside work time means the last check-in/out before the stamp was a
                    // check-in, for example check-in 08:00 then project stamp 09:00 gives true,
                    // while check-out 12:00 then project stamp 13:00 gives false.
                    result = lastStamp.IstStart;
                }
            }

            return result;
        }


        /// <summary>
        /// Finds the end stamp paired with a start stamp in the ascending list and returns null
        /// when no valid pair exists. isMehrArbeitsZeit is only ever set to true here, never reset,
        /// so the caller must initialise it.
        /// </summary>
        public ZeiterfassungZeitstempel GetMatchingEndTimeStampID(TimeTableEntry timestamp, DateTimeOffset? ersteNichtAbgeschlosenTag, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod_Asc, ref bool isMehrArbeitsZeit)
        {
            ZeiterfassungZeitstempel timeEntry = null;

            // Only start stamps may be paired forward. The reverse direction is handled by
            // GetMatchingStartTimeStampID.
            if (!timestamp.IsStart)
            {
                AppLogManager.Info("Timestamp must be a start entry(v2)!", EvroLor.Utils.LogAppModul.Server);
                throw new ArgumentException("Timestamp must be a start entry!");
            }

            // The next start of the same type at or after this one, excluding the stamp itself. If
            // it comes before the candidate end, that end belongs to the later start.
            ZeiterfassungZeitstempel nextStampDifferentProject = ZeitstempelsInPeriod_Asc.FirstOrDefault(z => (z.TimeTableTypeId == timestamp.Type.ID) && (z.IstStart == timestamp.IsStart) && (z.Id != timestamp.ID) && (z.TimeStamp >= timestamp.TimeStamp));

            // Candidate end: the first end stamp of the same type at or after the start. Other
            // types are ignored, so a project start never pairs with a check-out.
            timeEntry = ZeitstempelsInPeriod_Asc.FirstOrDefault(z => (z.TimeTableTypeId == timestamp.Type.ID) && (z.IstStart == false) && (z.Id != timestamp.ID) && (z.TimeStamp >= timestamp.TimeStamp));

            // eigenschaft des aktuellen Arbeitstages nochmal prüfen
            if (timeEntry != null)
            {
                // A span longer than the NotPossibleArtbeitZeit setting is rejected. With a
                // setting of 12 hours, a start at 06:00 and an end at 20:00 give 14 hours and are
                // dropped, unless the start lies at or before ersteNichtAbgeschlosenTag.
                if (timeEntry.TimeStamp - timestamp.TimeStamp > GlobalCache.Instance.GlobaleEinstellungen.NotPossibleArtbeitZeit)
                {
                    // nur sperren wenn vor mehrzeit gesperrt wurde
                    if (ersteNichtAbgeschlosenTag == null || (timestamp.TimeStamp > ersteNichtAbgeschlosenTag))
                    {
                        timeEntry = null;
                    }
                }
            }

            // Example: starts at 08:00 and 10:00 and an end at 12:00. For the 08:00 start the next
            // start at 10:00 precedes 12:00, so 08:00 gets no end and is reported as unpaired.
            if (timeEntry != null && nextStampDifferentProject != null && nextStampDifferentProject.TimeStamp < timeEntry.TimeStamp)
            {
                timeEntry = null;
            }
            else if (timeEntry != null && (timestamp.IsMehrMaxArtbeitZeit == false || timeEntry.IsMehrMaxArtbeitZeit == false))
            {
                   // Whenever a pair is found and either stamp has IsMehrMaxArtbeitZeit equal to
                   // false, the pair is flagged as overtime for the caller.
                   isMehrArbeitsZeit = true;
            }
            else if (timeEntry != null && (timestamp.IsMehrMaxArtbeitZeit == true || timeEntry.IsMehrMaxArtbeitZeit == true))
            {
                // nix
            }
            else if (timeEntry != null && ArbeitstagService.IsGehenInMaxArtbeitZeit(timestamp, timeEntry, ZeitstempelsInPeriod_Asc, timestamp.UserID, true) == ArbeitZeitTyp.DayInMaxArbeitzeit)
            {
                // Here the day classification is consulted: if the span lies within the maximum
                // working time, the pair is flagged and the overtime marker on the start stamp is
                // cleared in storage.
                isMehrArbeitsZeit = true;

                ArbeitstagService.SetMehrArbeit(timestamp.ID, false);
            }
            return timeEntry;
        }

        /// <summary>
        /// Mirror of GetMatchingEndTimeStampID for an end stamp: it searches backwards for the
        /// closest earlier start of the same type and applies the same length, ordering and
        /// overtime rules.
        /// </summary>
        public ZeiterfassungZeitstempel GetMatchingStartTimeStampID(TimeTableEntry timestamp, DateTimeOffset? ersteNichtAbgeschlosenTag, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod_Asc, ref bool isMehrArbeitsZeit)
        {
            ZeiterfassungZeitstempel timeEntry = null;

            if (timestamp.IsStart)
            {
                AppLogManager.Info("Timestamp must be an end entry(v2)!", EvroLor.Utils.LogAppModul.Server);
                throw new ArgumentException("Timestamp must be an end entry!");
            }

            // The latest other end stamp of the same type at or before this end. If it comes after
            // the candidate start, that start was already closed by it.
            ZeiterfassungZeitstempel nextStampDifferentProject = ZeitstempelsInPeriod_Asc.LastOrDefault(z => (z.TimeTableTypeId == timestamp.Type.ID) && (z.IstStart == timestamp.IsStart) && (z.Id != timestamp.ID) && (z.TimeStamp <= timestamp.TimeStamp));

            // LastOrDefault on the ascending list picks the closest start at or before the end.
            timeEntry = ZeitstempelsInPeriod_Asc.LastOrDefault(z => (z.TimeTableTypeId == timestamp.Type.ID) && (z.IstStart == true) && (z.Id != timestamp.ID) && (z.TimeStamp <= timestamp.TimeStamp));

            // Here the exemption from the length limit depends on the start stamp's time, not on
            // the end's, being at or before ersteNichtAbgeschlosenTag.
            if (timeEntry != null && timestamp.TimeStamp - timeEntry.TimeStamp > GlobalCache.Instance.GlobaleEinstellungen.NotPossibleArtbeitZeit)
            {
                // nur sperren wenn vor mehrzeit gesperrt wurde
                if (ersteNichtAbgeschlosenTag == null || (timeEntry.TimeStamp > ersteNichtAbgeschlosenTag))
                {
                    timeEntry = null;
                }
            }

            // letzter prüfen ob resultat gerade
            if (timeEntry != null && nextStampDifferentProject != null && nextStampDifferentProject.TimeStamp > timeEntry.TimeStamp)
            {
                // Example: start 08:00, end 10:00, end 12:00. For the 12:00 end the 10:00 end lies
                // after the 08:00 start, so 12:00 gets no start.
                timeEntry = null;
            }
            else if (timeEntry != null && (timestamp.IsMehrMaxArtbeitZeit == false || timeEntry.IsMehrMaxArtbeitZeit == false))
            {
                isMehrArbeitsZeit = true;
            }
            else if (timeEntry != null && (timestamp.IsMehrMaxArtbeitZeit == true || timeEntry.IsMehrMaxArtbeitZeit == true))
            {
                // nix
            }
            else if (timeEntry != null && ArbeitstagService.IsGehenInMaxArtbeitZeit(timeEntry, timestamp, ZeitstempelsInPeriod_Asc, timestamp.UserID, true) == ArbeitZeitTyp.DayInMaxArbeitzeit)
            {
                isMehrArbeitsZeit = true;

                ArbeitstagService.SetMehrArbeit(timestamp.ID, false);
            }

            return timeEntry;
        }

        /// <summary>
        /// This method does not only verify the existance of a matching end time stamp, but checks additional properties of timestamp
        /// </summary>
        /// <param name="timestamp"></param>
        /// <returns></returns>
        public IEnumerable<TimeTableIssue> VerifyTimeStamp(TimeTableEntry timestamp, DateTimeOffset? ersteNichtAbgeschlosenTag, ref bool isMehrArbeitFehler, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod_Asc = null)
        {
            // Collects issues instead of stopping at the first one, so a stamp can be reported as
            // outside work time and as unpaired at once. The work time check runs for all types
            // except check-in/out.
            var issues = new List<TimeTableIssue>();

            //Projektzeit immer prüfen da wir immer nur den aktuellen Zeitstempel kommm mit bekommen.

            if (timestamp.Type.ID != TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE)
            {
                if (ZeitstempelsInPeriod_Asc == null)
                {
                    // Without a preloaded list the work time check goes to the database via
                    // VerifyTimeStampIsInWorkTime. With a list, the in-memory variant is used
                    // instead.
                    if (VerifyTimeStampIsInWorkTime(timestamp) == false)
                    {
                        issues.Add(TimeTableIssue.IsNotInWorkTime);
                    }
                }
                else
                {
                    if (CheckTimeStampIsInWorkTime(timestamp, ZeitstempelsInPeriod_Asc) == false)
                    {
                        issues.Add(TimeTableIssue.IsNotInWorkTime);
                    }
                }
            }

            // A null list selects the database path, where the pair is looked up by ID. A supplied
            // list selects the in-memory matchers, which can also report overtime through
            // isMehrArbeitFehler.
            if (ZeitstempelsInPeriod_Asc == null)
            {
                if (timestamp.IsStart)
                {
                    // A null ID adds no pairing issue at all, while -1 is treated as no end stamp
                    // found.
                    long? matchingID = _databaseClient.GetMatchingEndTimeStampID(timestamp);
                    if (matchingID.HasValue)
                    {
                        TimeTableEntry matchingStamp = GetTimeStampByID(matchingID.Value);
                        var maxWork = ArbeitstagService.IsGehenInMaxArtbeitZeit(timestamp, matchingStamp, null, timestamp.UserID, true);

                        // If the day classification marks the check-in or check-out as not
                        // allowed, the pairing checks are skipped and only a work time issue
                        // collected above is returned.
                        if (maxWork == ArbeitZeitTyp.GehenIstNichtZulässig || maxWork == ArbeitZeitTyp.KommenIstNichtZulässig)
                        {
                            return issues;
                        }

                        if (matchingID == -1)
                        {
                            issues.Add(TimeTableIssue.HasNoMatchingEndStamp);
                        }
                        if (matchingID != -1)
                        {
                            // Project and customer of start and end must agree, and each
                            // difference is reported as its own issue.
                            if (matchingStamp.Project.ID != timestamp.Project.ID)
                            {
                                issues.Add(TimeTableIssue.StartAndEndHaveDifferentProjects);
                            }
                            if (matchingStamp.KundeID != timestamp.KundeID)
                            {
                                issues.Add(TimeTableIssue.StartAndEndHaveDifferentCustomers);
                            }
                        }
                    }
                }
                else
                {
                    long? matchingID = _databaseClient.GetMatchingStartTimeStampID(timestamp);
                    if (matchingID.HasValue)
                    {
                        TimeTableEntry matchingStamp = GetTimeStampByID(matchingID.Value);
                        var maxWork = ArbeitstagService.IsGehenInMaxArtbeitZeit(matchingStamp, timestamp, null, timestamp.UserID, true);

                        if (maxWork == ArbeitZeitTyp.GehenIstNichtZulässig || maxWork == ArbeitZeitTyp.KommenIstNichtZulässig)
                        {
                            return issues;
                        }

                        if (matchingID == -1)
                        {
                            issues.Add(TimeTableIssue.HasNoMatchingStartStamp);
                        }
                        else
                        {
                            // For an end stamp the database path compares only the project,
                            // whereas the list path below also compares the customer.
                            if (matchingStamp.Project.ID != timestamp.Project.ID)
                            {
                                issues.Add(TimeTableIssue.StartAndEndHaveDifferentProjects);
                            }
                        }
                    }
                }
            }
            else
            {
                // Today's date is taken from the local clock and compared with the date part of
                // the stored DB time stamp.
                DateTime noww = DateTime.Now;
                DateTimeOffset dt2 = timestamp.DBTimeStamp;

                if (timestamp.IsStart)
                {
                    var matchingEndStamp = GetMatchingEndTimeStampID(timestamp, ersteNichtAbgeschlosenTag, ZeitstempelsInPeriod_Asc, ref isMehrArbeitFehler);

                    // A missing end is only reported for stamps dated today or earlier, so a start
                    // booked for a future date is not flagged.
                    if (matchingEndStamp == null && dt2.Date <= noww.Date)
                    {
                        issues.Add(TimeTableIssue.HasNoMatchingEndStamp);
                    }
                    else if (matchingEndStamp != null)
                    {
                        if (matchingEndStamp.Projekt.ID != timestamp.Project.ID)
                        {
                            issues.Add(TimeTableIssue.StartAndEndHaveDifferentProjects);
                        }
                        // KundeId on the stored stamp is cast to long so it can be compared with
                        // the entry's KundeID.
                        if ((long)matchingEndStamp.KundeId != timestamp.KundeID)
                        {
                            issues.Add(TimeTableIssue.StartAndEndHaveDifferentCustomers);
                        }
                    }
                }
                else
                {
                    var matchingStartStamp = GetMatchingStartTimeStampID(timestamp, ersteNichtAbgeschlosenTag, ZeitstempelsInPeriod_Asc, ref isMehrArbeitFehler);

                    if (matchingStartStamp == null && dt2.Date <= noww.Date)
                    {
                        issues.Add(TimeTableIssue.HasNoMatchingStartStamp);
                    }
                    else if (matchingStartStamp != null)
                    {
                        if (matchingStartStamp.Projekt.ID != timestamp.Project.ID)
                        {
                            issues.Add(TimeTableIssue.StartAndEndHaveDifferentProjects);
                        }
                        if ((long)matchingStartStamp.KundeId != timestamp.KundeID)
                        {
                            issues.Add(TimeTableIssue.StartAndEndHaveDifferentCustomers);
                        }
                    }
                }
            }

            return issues;
        }

        /// <summary>
        /// This function analyses a given day entry for issues e.g. worktime exceeding issues
        /// </summary>
        /// <param name="dayData"></param>
        /// <returns></returns>
        public IEnumerable<TimeTableDayIssue> VerifyDayData(TimeTableDay dayData, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod = null)
        {
            // Day-level checks are fully handled by ArbeitstagService, which receives the optional
            // preloaded stamp list unchanged.
            return ArbeitstagService.VerifyDayData(dayData, ZeitstempelsInPeriod);
        }

        [Obsolete("Use VerifyTimeStamp instead for more comprehensive issue analysis")]
        public bool VerifyTimeStampHasMatchingStamp(TimeTableEntry timestamp)
        {
            // Start stamps look for an end (an open start counts as fine), end stamps look for a
            // start.
            return timestamp.IsStart ? IsOpenEntryOrExistsEndEntryFor(timestamp) : ExistsStartEntryFor(timestamp);
        }
        
        [Obsolete("Use VerifyTimeStamp instead for more comprehensive issue analysis")]
        public bool IsOpenEntryOrExistsEndEntryFor(TimeTableEntry timestamp)
        {
            long? matchingID = _databaseClient.GetMatchingEndTimeStampID(timestamp);
            // Lifted comparison makes a null ID compare unequal to -1, so a null lookup result
            // counts as matching here, unlike in ExistsStartEntryFor.
            return matchingID != -1;
        }
        
        [Obsolete("Use VerifyTimeStamp instead for more comprehensive issue analysis")]
        private bool ExistsStartEntryFor(TimeTableEntry timestamp)
        {
            long? matchingID = _databaseClient.GetMatchingStartTimeStampID(timestamp);
            // A null lookup result yields false, so only a real ID other than -1 counts as a
            // matching start.
            return matchingID.HasValue ? matchingID != -1 : false;
        }

        public bool VerifyTimeStampIsInWorkTime(TimeTableEntry timestamp)
        {
            if (timestamp.IsCheckInOut)
            {
                return true;
            }
            else
            {
                // Computes the maximum working time without breaks up to the stamp's time and lets
                // the database decide whether the stamp lies within it.
                TimeSpan worktimeUntilNow = ArbeitstagService.GetMaxArtbeitZeitOhnePausen(timestamp.UserID, timestamp.TimeStamp, null, false);
                return _databaseClient.CheckTimeStampIsInWorkTime(timestamp, worktimeUntilNow);
            }
        }

        public bool VerifyTimeStampIsInCoreTime(TimeTableEntry timestamp)
        {
            return true;
        }

        public void AddCommentToTimeStamp(long? timeStampID, string comment)
        {
            // A null ID is ignored silently instead of being passed to the database.
            if (timeStampID == null)
            {
                return;
            }

            TimeStampDB.AddCommentToTimeStamp(timeStampID.Value, comment);
        }

        /// <summary>
        /// Inserts a stamp for a user and logs it as an AddTimeTableEntry action. When the
        /// logged-in user may not decide, the stamp is stored as pending and a correction request
        /// goes to the approvers. Returns the new stamp ID, or null when the insert failed.
        /// </summary>
        public long? SetManualTimeStamp(LoginInfo session, TimeTableEntryRequest timeStamp, string actionComment, bool istMitfPflegen = true)
        {
            DateTimeOffset actionTimeStamp;
            // Fingerprint entries keep their own capture time as the action time, all others use
            // the SQL server's current time.
            if (timeStamp.isFingerEntry)
            {
                actionTimeStamp = timeStamp.TimeStamp;
            }
            else
            {
                actionTimeStamp = GetCurrentSQLTime();
            }
            bool mayDecideLocally = true;
            // Offline sessions skip the permission check and always decide locally.
            if (!session.fromOffLine)
            {
                mayDecideLocally = LoggedUserMayDecideAction(TimeTableActionTypes.AddTimeTableEntry, timeStamp.UserID);
            }

            long? createdID;
            createdID = null;
            if (mayDecideLocally)
            {
                createdID = TimeStampDB.InsertPanelTimeStamp(timeStamp, NettoZeitKorrekturTyp.NichtAngepasst);
            }
            else
            {
                // In diesem Fall wird ein temporärer Timestamp erzeugt, der erst über ein Bestätigung gültig wird (wird gelöscht wenn Bestätigung abgelehnt wurde).
                timeStamp.IsPending = true;
                // The pending stamp only becomes valid after approval.
                createdID = TimeStampDB.InsertPanelTimeStamp(timeStamp, NettoZeitKorrekturTyp.NichtAngepasst);
            }

            // Returning before the action is written means a rejected insert leaves no action
            // record and triggers no messages or sync.
            if (!createdID.HasValue)
            { //Wenn dieser Wert leer ist konnte der Timestamp nicht angelegt werden (doppelter Eintrag)
                AppLogManager.Important("SetManualTimeStamp; createdID is null", EvroLor.Utils.LogAppModul.Server);
                return createdID;
            }

            //SpeichereLog->Bei anlagen von doppelten Einträgen wird noch der LOG  angelegt bzw nicht gelöscht daher nach oben verschoben.
            TimeTableAction taction = new TimeTableAction()
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = actionTimeStamp,
                ActionType = TimeTableActionTypes.AddTimeTableEntry,
                ActionState = mayDecideLocally ? TimeTableActionStates.ClosedExecuted : TimeTableActionStates.AwaitingApproval,
                ActionDecidedUserID = mayDecideLocally ? session.LoggedUser.ID : 0,
                ActionDecidedDateTime = mayDecideLocally ? actionTimeStamp : (DateTimeOffset?)null,
                TimeTableEntryID = createdID.Value,
                OldEntryValue = null,
                NewEntryValue = timeStamp.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = GlobalCache.Instance.serverVersion,
                Comment = actionComment
            };

            long? actionID = TimeStampDB.InsertTimeTableAction(taction);

            // Auch wenn der TimeStamp vom Admin selbst angelegt wird, muss dennoch der Status bei dem Chef aktualisiert werden
            // (es kann ja in Hintergrund noch ein Chef für den Schreibtischinhaber wirken)
            if (!session.fromOffLine)
            {
                AdjustDBStatus(Zeiterfassung.Database.AbsenceManagementConversions.ToZeiterfassungUser(_UM4Manager.GetUserLight((ulong)timeStamp.UserID)));
            }
            // The action is reloaded from the database because TargetUserID is read from the
            // stored record, not from the object built above.
            TimeTableAction insertedTimeTableAction = _databaseClient.GetTimeTableActionByID(actionID.Value);
            if (mayDecideLocally == true)
            {
                // Benachrichtigt den Mitarbeiter wenn die Änderung ein andere vorgenommen hat.
                if (insertedTimeTableAction.TargetUserID != session.LoggedUser.ID)
                {
                    this.InsertTimeTableMessage(this.CreateCorrectionInfoMessage(insertedTimeTableAction, session.LoggedUser));
                }
            }
            else
            {
                // Eine Nachricht an den Chef und den CC User erzeugen, die zu einen Änderung auffordert!
                this.InsertTimeTableMessage(this.CreateCorrectionRequestMessage(insertedTimeTableAction, session.LoggedUser));
            }

            // Für die Mehrarbeitsvergütung die Zeiten neu nachbearbeiten
            if (mayDecideLocally && istMitfPflegen)
            {
                UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)timeStamp.UserID, timeStamp.TimeStamp.Date);
            }

            // The sync update is sent even for pending stamps, addressed to the stamp owner and
            // tagged with the logged-in user.
            SyncManager.UpdateSyncObject(new SyncObject() { SyncTyp = SyncTypEnum.TimeTableEntry, UserId = (ulong)session.LoggedUser.ID }, (ulong)timeStamp.UserID);

            return createdID;
        }

        /// <summary>
        /// Changes a stamp's time, or only records the request when the logged-in user may not
        /// decide it. Unlike SetManualTimeStamp, the permission check also runs for offline
        /// sessions and there is no return value.
        /// </summary>
        public void EditTimeStamp(LoginInfo session, long timeStampID, DateTimeOffset newValue, string actionComment)
        {
            // The stored entry is loaded first because its old time goes into the action log and
            // its owner drives the permission check, status update and overtime refresh.
            TimeTableEntry oldValue = GetTimeStampByID(timeStampID);
            DateTimeOffset actionTimeStamp = GetCurrentSQLTime();

            bool mayDecideLocally = LoggedUserMayDecideAction(TimeTableActionTypes.EditTimeStampValue, oldValue.UserID);
            if (mayDecideLocally)
            {
                // Without permission the stored time stays unchanged and only the action awaiting
                // approval records the new value.
                _databaseClient.UpdatePanelTimeStampTime(timeStampID, newValue, NettoZeitKorrekturTyp.NichtAngepasst);
            }

            TimeTableAction taction = new TimeTableAction()
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = actionTimeStamp,
                ActionType = TimeTableActionTypes.EditTimeStampValue,
                ActionState = mayDecideLocally ? TimeTableActionStates.ClosedExecuted : TimeTableActionStates.AwaitingApproval,
                ActionDecidedUserID = mayDecideLocally ? session.LoggedUser.ID : 0,
                ActionDecidedDateTime = mayDecideLocally ? actionTimeStamp : (DateTimeOffset?)null,
                TimeTableEntryID = timeStampID,
                OldEntryValue = oldValue.TimeStamp,
                NewEntryValue = newValue,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = GlobalCache.Instance.serverVersion,
                Comment = actionComment
            };

            long? actionID = TimeStampDB.InsertTimeTableAction(taction);

            // Auch wenn der TimeStamp vom Admin selbst geändert wird, muss dennoch der Status bei dem Chef aktualisiert werden
            // (es kann ja in Hintergrund noch ein Chef für den Schreibtischinhaber wirken)
            if (!session.fromOffLine)
            {
                AdjustDBStatus(Zeiterfassung.Database.AbsenceManagementConversions.ToZeiterfassungUser(_UM4Manager.GetUserLight((ulong)oldValue.UserID)));
            }

            TimeTableAction insertedTimeTableAction = _databaseClient.GetTimeTableActionByID(actionID.Value);

            if (mayDecideLocally == true)
            {
                // Benachrichtigt den Mitarbeiter wenn die Änderung ein andere vorgenommen hat.
                if (insertedTimeTableAction.TargetUserID != session.LoggedUser.ID)
                {
                    InsertTimeTableMessage(CreateCorrectionInfoMessage(insertedTimeTableAction, session.LoggedUser));
                }
            }
            else
            {
                // Eine Nachricht an den Chef und den CC User erzeugen, die zu einen Änderung auffordert!
                InsertTimeTableMessage(CreateCorrectionRequestMessage(insertedTimeTableAction, session.LoggedUser));
            }
            // Für die Mehrarbeitsvergütung die Zeiten neu nachbearbeiten
            if (mayDecideLocally)
            {
                // The overtime balance is refreshed for the day of the old time, as loaded before
                // the update.
                UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)oldValue.UserID, oldValue.TimeStamp.Date);
            }
        }

        /// <summary>
        /// For the VorhergehendeZeitUmSekundeErhoet correction type, the new value is moved to one
        /// second after the user's time table item found for it. For example, an item at 08:00:00
        /// gives 08:00:01. Other types, or no item found, return the value unchanged.
        /// </summary>
        private DateTimeOffset CheckNewValue(DateTimeOffset newValue, NettoZeitKorrekturTyp actionTyp, long userID)
        {
            if (actionTyp == NettoZeitKorrekturTyp.VorhergehendeZeitUmSekundeErhoet)
            {
                TimeTable lastTimeTableForNewValue = EvroLor.Utils.Data.BL.TimeTableManagerStatic.GetItemByTimeStamp(newValue, userID, false);
                if (lastTimeTableForNewValue != null)
                {
                    newValue = lastTimeTableForNewValue.timeStamp.AddSeconds(1);
                }
            }

            return newValue;
        }

    }
}
