/*
 * Turns raw clock stamps into bookings and decides who may see or change them.
 * ErmittleZeitbuchungenAusZeitstempeln sorts the stamps and enriches each one through
 * getKorrekturdatenDesZeitstempels with the latest correction in its action history. It then pairs
 * start and end stamps per time type into Zeitbuchung objects, whose correction note joins the
 * data of both stamps. GetPauseDauertVonBuchnungen pairs pause stamps the same way to sum their
 * length. The two message factories build system notifications addressed to a user's leaders. The
 * ZE_May checks combine the logged user, the org units they are authorised for, global settings
 * and named rights held in GlobalCache.
 */
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Common.Core.Zeiterfassung;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class ZeitstempelService
    {

        /// <summary>
        /// Copies the data of the last correction action into the stamp itself. Only
        /// CORRECT_TIMESTAMP and ACCEPT_DECLINE_TIMESTAMP_CORRECTION actions count, and "last"
        /// means last in the order TimeStampDB returns the history. With an empty history the stamp
        /// is left untouched.
        /// </summary>
        public static void getKorrekturdatenDesZeitstempels(ZeiterfassungZeitstempel zs)
        {
            string ks = null;
            DateTimeOffset korrigiertUm = DateTimeOffset.Now;
            string korrigiertVon = null;
            TimeTableActionStates? state = null;

            IEnumerable<TimeTableAction> history = TimeStampDB.GetActionHistoryOfTimeStamp(zs.Id);

            // If the history has entries but none of the two correction types, the stamp still
            // gets a null status and comment. Its KorrekturDatum is then set to the current time
            // from the default above.
            if (history.Any())
            {
                // The same filter and LastOrDefault run again for the date, the user and the
                // state. All four values therefore come from the same action.
                ks = history.Where(ae => ae.ActionType == TimeTableActionTypes.CORRECT_TIMESTAMP || ae.ActionType == TimeTableActionTypes.ACCEPT_DECLINE_TIMESTAMP_CORRECTION)?.LastOrDefault()?.Comment;
                DateTimeOffset? date = history.Where(ae => ae.ActionType == TimeTableActionTypes.CORRECT_TIMESTAMP || ae.ActionType == TimeTableActionTypes.ACCEPT_DECLINE_TIMESTAMP_CORRECTION)?.LastOrDefault()?.ActionDecidedDateTime;
                if (date.HasValue) {
                    korrigiertUm = date.Value;
                }
                long? userid = history.Where(ae => ae.ActionType == TimeTableActionTypes.CORRECT_TIMESTAMP || ae.ActionType == TimeTableActionTypes.ACCEPT_DECLINE_TIMESTAMP_CORRECTION)?.LastOrDefault()?.ActionDecidedUserID;
                // Only a positive deciding user ID is resolved to a name. With ID 0 or none,
                // KorrekturMitarbeiter and KorrigiertVon keep their previous values.
                if (userid.HasValue && userid > 0)
                {
                    korrigiertVon = MitarbeiterDB.SucheMitarbeiter((ulong)userid.Value).FullName;
                    zs.KorrekturMitarbeiter = korrigiertVon;
                    zs.KorrigiertVon = (ulong)userid.Value;
                }
                state = history.Where(ae => ae.ActionType == TimeTableActionTypes.CORRECT_TIMESTAMP || ae.ActionType == TimeTableActionTypes.ACCEPT_DECLINE_TIMESTAMP_CORRECTION)?.LastOrDefault()?.ActionState;

                zs.KorrekturStatus = state;
                zs.KorrekturDatum = korrigiertUm;
                zs.KorrekturKommentar = ks;
            }
        }

        /// <summary>
        /// Appends the built bookings to result without clearing it. Only the ordering of
        /// alleZeitstempel is local: the sorted list is a new copy, so the caller's list keeps its
        /// order. The stamp objects themselves are still modified by
        /// getKorrekturdatenDesZeitstempels.
        /// </summary>
        public static void ErmittleZeitbuchungenAusZeitstempeln(ref List<Zeitbuchung> result, List<ZeiterfassungZeitstempel> alleZeitstempel, ulong userId)
        {
            alleZeitstempel = alleZeitstempel.OrderBy(t => t.TimeStamp).ToList();

            // The correction data has to be filled in before the pairing loop, because that loop
            // reads KorrekturKommentar, KorrekturMitarbeiter and KorrekturDatum of both stamps.
            foreach (ZeiterfassungZeitstempel mw in alleZeitstempel)
            {
                getKorrekturdatenDesZeitstempels(mw);
            }

            // Holds at most one open booking per TimeTableTypeId. Different time types can
            // overlap, but two starts of the same type cannot.
            Dictionary<int, Zeitbuchung> aktiv = new Dictionary<int, Zeitbuchung>();

            // Always true here, so the branches below always build the timestamp from its date and
            // time parts.
            bool runden = true;

            foreach (ZeiterfassungZeitstempel stempel in alleZeitstempel)
            {
                if (stempel.IstStart)
                {
                    // A second start of a type that is already open is ignored, and the earlier
                    // start stays the booking's von. A start that never gets a matching end stays
                    // in aktiv and is not added to result.
                    if (!aktiv.ContainsKey(stempel.TimeTableTypeId))
                    {
                        //Zeitbuchungsobj.
                        Zeitbuchung zb = new Zeitbuchung();

                        zb.zeittyp = ZeitTypService.ErmittleZeittyp(stempel.TimeTableTypeId);
                        zb.zeittypId = stempel.TimeTableTypeId;
                        zb.wawiIdArtikel = zb.zeittyp.WawiId;

                        if (runden)
                        {
                            DateTimeOffset originalTimeStamp = stempel.TimeStamp;
                            originalTimeStamp = DateTimeUtil.RoundToMilliseconds(originalTimeStamp);
                            // Rebuilding from the date and time parts down to the millisecond
                            // drops any ticks below a whole millisecond and keeps the original
                            // offset.
                            DateTimeOffset rounded = new DateTimeOffset(originalTimeStamp.Year, originalTimeStamp.Month, originalTimeStamp.Day,
                            originalTimeStamp.Hour, originalTimeStamp.Minute, originalTimeStamp.Second, originalTimeStamp.Millisecond, originalTimeStamp.Offset);
                            zb.von = rounded;
                        }
                        else
                        {
                            zb.von = stempel.TimeStamp;
                        }
                        zb.vonId = (ulong)stempel.Id;

                        zb.kommentar = stempel.Kommentar;
                        zb.korrekturbuchung = zb.korrekturbuchung || stempel.IstKorrigiert;

                        if (zb.korrekturbuchung)
                        {
                            if (!string.IsNullOrEmpty(stempel.KorrekturKommentar))
                            {
                                // The correction part from the start stamp reads 'comment'
                                // (Mitarbeiter/local date). Without a comment, only the
                                // parenthesised part is written.
                                zb.kommentarKorrekturbuchung = "'" + stempel.KorrekturKommentar + "'";
                            }
                            else
                            {
                                zb.kommentarKorrekturbuchung = "";
                            }

                            zb.kommentarKorrekturbuchung += " (" + stempel.KorrekturMitarbeiter + "/" +
                                    stempel.KorrekturDatum.LocalDateTime.ToString() + ")";
                        }
                        zb.AutoWorktime = stempel.AutoWorktime;

                        aktiv.Add(stempel.TimeTableTypeId, zb);
                    }
                }
                else //Ende
                {
                    // An end stamp with no open booking of its type is skipped. The booking is
                    // finished and added to result only here.
                    if (!stempel.IstStart && aktiv.ContainsKey(stempel.TimeTableTypeId))
                    {
                        Zeitbuchung zb = null;
                        aktiv.TryGetValue(stempel.TimeTableTypeId, out zb);

                        if (runden)
                        {
                            DateTimeOffset originalTimeStamp = stempel.TimeStamp;
                            originalTimeStamp = DateTimeUtil.RoundToMilliseconds(originalTimeStamp);
                            DateTimeOffset rounded = new DateTimeOffset(originalTimeStamp.Year, originalTimeStamp.Month, originalTimeStamp.Day,
                            originalTimeStamp.Hour, originalTimeStamp.Minute, originalTimeStamp.Second, originalTimeStamp.Millisecond, originalTimeStamp.Offset);
                            zb.bis = rounded;
                        }
                        else
                        {
                            zb.bis = stempel.TimeStamp;
                        }

                        zb.bisId = (ulong)stempel.Id;

                        // A non-empty end comment replaces the comment taken from the start stamp.
                        if (stempel.Kommentar.Length > 0)
                        {
                            zb.kommentar = stempel.Kommentar;
                        }

                        // Project and customer always come from the end stamp. The customer's
                        // WawiID is looked up only for a positive customer ID.
                        zb.projektId = stempel.ProjektId;
                        zb.kundeId = stempel.KundeId;
                        if (zb.kundeId > 0)
                        {
                            zb.wawiIdKunde =(ulong) KundenService.ErmittleKunde(stempel.KundeId).WawiID;
                        }
                  
                        // The booking counts as a correction if either stamp was corrected. In
                        // that case the end stamp's correction data is appended as well, even when
                        // only the start was corrected.
                        zb.korrekturbuchung = zb.korrekturbuchung || stempel.IstKorrigiert;

                        if (zb.korrekturbuchung)
                        {
                            // If the start already produced a note, the end's part is joined with
                            // "| ". For example, start comment A by X and end comment B by Y give
                            // 'A' (X/d1)| 'B' (Y/d2).
                            if (!string.IsNullOrWhiteSpace(zb.kommentarKorrekturbuchung))
                            {
                                if (!string.IsNullOrWhiteSpace(stempel.KorrekturKommentar))
                                {
                                    if (zb.kommentarKorrekturbuchung == null)
                                    {
                                        zb.kommentarKorrekturbuchung = "";
                                    }
                                    zb.kommentarKorrekturbuchung += "| '" + stempel.KorrekturKommentar + "'";
                                }
                                zb.kommentarKorrekturbuchung += " (" + stempel.KorrekturMitarbeiter + "/" +
                                        stempel.KorrekturDatum.LocalDateTime.ToString() + ")";
                            }
                            else
                            {
                                if (!string.IsNullOrWhiteSpace(stempel.KorrekturKommentar))
                                {
                                    if (zb.kommentarKorrekturbuchung == null)
                                    {
                                        zb.kommentarKorrekturbuchung = "";
                                    }
                                    zb.kommentarKorrekturbuchung += "'" + stempel.KorrekturKommentar + "'";
                                }
                                zb.kommentarKorrekturbuchung += " (" + stempel.KorrekturMitarbeiter + "/" +
                                        stempel.KorrekturDatum.LocalDateTime.ToString() + ")";
                            }

                        }

                        // Removing the type reopens it, so a later start of the same type begins a
                        // new booking.
                        aktiv.Remove(stempel.TimeTableTypeId);

                        zb.mitarbeiterId = userId;

                        result.Add(zb);
                        StringBuilder f = new StringBuilder();
                        f.Append(" (");
                        f.Append("Zeittyp:" + zb.zeittyp.Bezeichnung);
                        if (zb.projektId > 0)
                        {
                            f.Append(", Projekt:" + zb.projektId.ToString());
                        }
                        if (zb.kundeId > 0)
                        {
                            f.Append(", Kunde:" + zb.kundeId.ToString());
                        }
                        f.Append(")");

                    }
                }
            }
        }

        /// <summary>
        /// Passes straight through to TimeStampDB for the given user and day range.
        /// </summary>
        public static IEnumerable<TimeTableEntry> GetTimeStampsInDayRange(User user, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            return TimeStampDB.GetTimeStampsInDayRange(user, startDate, endDate);
        }

        /// <summary>
        /// Passes straight through to TimeStampDB for the given user and exact time range.
        /// </summary>
        public static IEnumerable<TimeTableEntry> GetTimeStampsInTimeRange(User user, DateTimeOffset startZeitpunkt, DateTimeOffset endZeitpunkt)
        {
            return TimeStampDB.GetTimeStampsInTimeRange(user, startZeitpunkt, endZeitpunkt);
        }

        /// <summary>
        /// Builds a system message about a day issue, addressed to all leaders of the user. Issue
        /// levels up to and including WARNING get NORMAL urgency, and any higher level gets HIGH.
        /// The creation time is taken from the SQL server, not the local clock.
        /// </summary>
        public static TimeTableMessage CreateIssueNotificationMessage(TimeTableDayIssue issue, DateTimeOffset date, User user, MessageType msgType)
        {
            return new TimeTableMessage()
            {
                Type = msgType,
                SenderParty = MessageParty.ForSystem(),
                LinkedObject = MessageLinkedObject.ForIssueWithDay(issue, date, user.ID),
                RecipientParty = MessageParty.ForAllLeadersOfUser(user.ID),
                UrgencyLevel = issue.GetIssueLevel() <= TimeTableDayIssueLevel.WARNING ? MessageUrgencyLevel.NORMAL : MessageUrgencyLevel.HIGH,
                CreationDate = GlobalService.GetCurrentSQLTime()
            };
        }

        /// <summary>
        /// Returns the total length of all closed pause intervals. Each interval longer than the
        /// short-pause allowance is also added to furAutoPausen, which is increased and never
        /// reset. Example: with an allowance of 15 minutes, pauses of 20 and 10 minutes return 30
        /// minutes and add 20 minutes to furAutoPausen.
        /// </summary>
        public static TimeSpan GetPauseDauertVonBuchnungen(List<ZeiterfassungZeitstempel> pausen, ref TimeSpan furAutoPausen)
        {
            pausen = pausen.OrderBy(p => p.TimeStamp).ToList();
            TimeSpan erg = new TimeSpan();
            DateTimeOffset? start = null;

            // An empty list returns zero and leaves furAutoPausen unchanged.
            if (pausen.Count>0)
            {
                // The allowance is looked up once, for the date of the earliest pause stamp, and
                // applies to every interval in the list.
                TimeSpan curPausenzeit = GlobalCache.Instance.kurzPausen.GetKurzPausen(pausen[0].TimeStamp.DateTime);
                foreach (ZeiterfassungZeitstempel pausenteil in pausen)
                {
                    if (pausenteil.IstStart)
                    {
                        // Repeated start stamps keep the first one. An end without an open start
                        // is ignored, and a trailing start without an end is not counted.
                        if (start == null)
                        {
                            start = pausenteil.TimeStamp;
                        }
                    }
                    else
                    {
                        if (start != null)
                        {
                            TimeSpan diffTime = pausenteil.TimeStamp - (DateTimeOffset)start;
                            erg += diffTime;
                            if (diffTime > curPausenzeit)
                            {
                                furAutoPausen = furAutoPausen + diffTime;
                            }
                        }

                        // Reset after every end stamp, so each end closes at most one interval.
                        start = null;
                    }
                }
            }
            return erg;
        }

        /// <summary>
        /// Like CreateIssueNotificationMessage, but the message is tied to a single stamp and
        /// always has type BOOKING_ISSUE_FOUND. Its recipients are the leaders of the stamp's user.
        /// </summary>
        public static TimeTableMessage CreateIssueNotificationMessageWithStamp(TimeTableIssue issue, TimeTableEntry timeStamp)
        {
            return new TimeTableMessage()
            {
                Type = MessageType.BOOKING_ISSUE_FOUND,
                SenderParty = MessageParty.ForSystem(),
                LinkedObject = MessageLinkedObject.ForIssueWithStamp(issue,timeStamp.ID),
                RecipientParty = MessageParty.ForAllLeadersOfUser(timeStamp.UserID),
                UrgencyLevel = issue.GetIssueLevel() <= TimeTableIssueLevel.WARNING ? MessageUrgencyLevel.NORMAL : MessageUrgencyLevel.HIGH,
                CreationDate = GlobalService.GetCurrentSQLTime()
            };
        }

        /// <summary>
        /// The checks run in order, and the first one that passes grants access. Logged user ID 0
        /// and the user's own stamps always pass. For anyone else, the target's org unit must be
        /// found in the logged user's authorised org unit trees. Only then do the leader or
        /// assistant roles (each gated by a global setting) or the ZE_BOOKING_VIEW_OF_VISIBLE_USERS
        /// right apply.
        /// </summary>
        public static bool ZE_MayViewUserTimestamps(ulong userId)
        {
            AbsenceUser loggedUser = SingletoneUM4.Instance.am.LoggedUser;
            if (loggedUser.ID == 0)
            {
                return true;
            }

            if (loggedUser.ID == userId)
            {
                return true;
            }

            AbsenceUser targetUser = SingletoneUM4.Instance.am.GetUser(userId, false, false, true, false, false, Helpers.OrgUnitMemberTypes.MITGLIED);
            AbsenceOrganisationalUnit intendedOrgUnit = null;

            // A failing lookup is logged and handled like a unit that was not found, which denies
            // access below.
            try
            {
                intendedOrgUnit = SingletoneUM4.Instance.am.AuthOrgUnits.GetOrganisationalUnitByIDInTrees(targetUser.OrgUnit.ID) as AbsenceOrganisationalUnit;
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
            }


            if (intendedOrgUnit == null)
            {
                return false;
            }
            else if (SingletoneUM4.Instance.am.LoggedUserIsLeaderInUnitIds.Any(l => l == targetUser.OrgUnit.ID) && GlobalCache.Instance.GlobaleEinstellungen.LeaderCanZEEntryView)
            {
                return true;
            }
            else if (SingletoneUM4.Instance.am.LoggedUserIsAssistentInUnitIds.Any(l => l == targetUser.OrgUnit.ID) && GlobalCache.Instance.GlobaleEinstellungen.AsistentCanZEEntryView)
            {
                return true;
            }
            else if (intendedOrgUnit.OrgUnitLevelOfLoggedUser == (uint)Helpers.OrgUnitMemberTypes.CHEF && GlobalCache.Instance.GlobaleEinstellungen.LeaderCanZEEntryView)
            {
                return true;
            }
            else if (intendedOrgUnit.OrgUnitLevelOfLoggedUser == (uint)Helpers.OrgUnitMemberTypes.ASSISTENT && GlobalCache.Instance.GlobaleEinstellungen.AsistentCanZEEntryView)
            {
                return true;
            }
            else if (GlobalCache.Instance.ZEUserAuthorisation.Any(a => a.ID == "ZE_BOOKING_VIEW_OF_VISIBLE_USERS"))
            {
                return true;
            }

            return false;
        }
        /// <summary>
        /// Own stamps can be edited with the ZE_BOOKING_EDIT_OWN right, or when the logged user's
        /// own level is assistant or leader and the matching global setting allows it. Other
        /// members' levels get no edit right from this switch.
        /// </summary>
        public static bool ZE_MayEditUserTimestamps(ulong userId)
        {
            ulong thisUserId = SingletoneUM4.Instance.am.LoggedUser.ID;

            if (thisUserId == 0)
            {
                return true;
            }
            else
            {
                if (thisUserId == userId)
                {
                    if (GlobalCache.Instance.ZEUserAuthorisation.Any(a => a.ID == "ZE_BOOKING_EDIT_OWN"))
                    {
                        return true;
                    }

                    switch (SingletoneUM4.Instance.am.LoggedUser.OrgUnitLevel)
                    {
                        case Helpers.OrgUnitMemberTypes.ASSISTENT:
                            //Assistent
                            if (GlobalCache.Instance.GlobaleEinstellungen.AsistentCanOwnZEEntryEdit)
                            {
                                return true;
                            }
                            break;
                        case Helpers.OrgUnitMemberTypes.CHEF:
                            //Chef
                            if (GlobalCache.Instance.GlobaleEinstellungen.LeaderCanOwnZEEntryEdit)
                            {
                                return true;
                            }
                            break;
                    }
                }
                else
                {
                    //Fremdeintrag
                    AbsenceUser targetUser = SingletoneUM4.Instance.am.GetUser(userId, false, false, true, false, false, Helpers.OrgUnitMemberTypes.MITGLIED);
                    AbsenceOrganisationalUnit intendedOrgUnit = null;

                    try
                    {
                        intendedOrgUnit = SingletoneUM4.Instance.am.AuthOrgUnits.GetOrganisationalUnitByIDInTrees(targetUser.OrgUnit.ID) as AbsenceOrganisationalUnit;
                    }
                    catch (Exception e)
                    {
                        AppLogManager.Error(e);
                    }


                    if (intendedOrgUnit == null)
                    {
                        return false;
                    }
                    else
                    {
                        switch (intendedOrgUnit.OrgUnitLevelOfLoggedUser)
                        {
                            case Helpers.OrgUnitMemberTypes.ASSISTENT:
                                //Assistent
                                if (GlobalCache.Instance.GlobaleEinstellungen.AsistentCanZEEntryEdit)
                                {
                                    return true;
                                }
                                break;
                            case Helpers.OrgUnitMemberTypes.CHEF:
                                //Chef
                                if (GlobalCache.Instance.GlobaleEinstellungen.LeaderCanZEEntryEdit)
                                {
                                    return true;
                                }
                                break;
                            default:
                                break;
                        }

                        if (GlobalCache.Instance.ZEUserAuthorisation.Any(a => a.ID == "ZE_BOOKING_EDIT_OF_VISIBLE_USERS"))
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Payment editing depends only on the logged user: ID 0, or holding the
        /// ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS right. Unlike the booking checks, no org unit is looked
        /// up.
        /// </summary>
        public static bool ZE_MayEditUserZahlungs(ulong userId) {
            ulong thisUserId = SingletoneUM4.Instance.am.LoggedUser.ID;

            if(thisUserId == 0) {
                return true;
            }
            
            if(GlobalCache.Instance.ZEUserAuthorisation.Any(a => a.ID == "ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS")) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Payments can be viewed by logged user ID 0, for one's own user, or with the payment edit
        /// right. No separate view right is checked.
        /// </summary>
        public static bool ZE_MayViewUserZahlungs(ulong userId) {
            AbsenceUser loggedUser = SingletoneUM4.Instance.am.LoggedUser;
            if(loggedUser.ID == 0) {
                return true;
            }

            if(loggedUser.ID == userId) {
                return true;
            }

            if(GlobalCache.Instance.ZEUserAuthorisation.Any(a => a.ID == "ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS")) {
                return true;
            }

            return false;
        }
    }

}
