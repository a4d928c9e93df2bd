/*
 * Gathers the facade's user, message, time-stamp, day-statistics, project and time-type
 * operations, and hands most of them to _UM4Manager, _databaseClient or a service class,
 * converting the results to Zeiterfassung types on the way back. The correction and issue message
 * builders only fill in a TimeTableMessage, and InsertTimeTableMessage is what stores one. Queued
 * messages are split into a short-term and a long-term queue by MessageIsInPriorityQueue, and both
 * the pending lists and the last-sent lookups use that same test. GetCurrentUserAccountStats
 * builds the header statistics from the employee's settings, today's TimeTableDay and the current
 * month's values, then sets display colours before NettoZeitKorrektur gets the result.
 */
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Logic.Service;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Zeiterfassung.DataAccess;

namespace Evrolor.Zeiterfassung.Logic
{
	public abstract partial class AbstractBusinessFacade : IBusinessFacade
	{
		#region Users

		/// <summary>
		/// True only when the action still waits for a management decision and the logged user is
		/// both its initiator and its target, so an action that one user started for another cannot
		/// be cancelled by either of them.
		/// </summary>
		public bool LoggedUserMayCancelAction(LoginInfo session, TimeTableAction action)
		{
			// any action can only be canceled by the originating user
			return (action.ActionState == TimeTableActionStates.ZE_ACTION_STATE_MGTREQ) && (action.ActionInitiatedUserID == session.LoggedUser.ID && action.TargetUserID == session.LoggedUser.ID);
		}

		public decimal? GetRemainingLeaveOfUserInDays(User user, DateTime calcDate)
		{
			// The null-conditional returns null when the manager has no vacation-year statistics.
			// The year is taken from calcDate and the time of day is dropped.
			return _UM4Manager.GetVacationYearStatisticsForUserWithID((ulong)user.ID, calcDate.Year, calcDate.Date)?.LeaveRemaining;
		}

		/// <returns>null if no stats are available (i.e. working day calendar not existing)</returns>
		public decimal? GetCurrentRemainingLeave(LoginInfo session)
		{
			// Uses the local date, so the figure is the one for the start of today, not for a
			// given time.
			return GetRemainingLeaveOfUserInDays(session.LoggedUser, DateTime.Today);
		}

		[Obsolete("lacks support for different interpretations of ZE-MOD entries, consider using TimeTableDays")]
		public Dictionary<DateTime, TimeSpan> GetPlannedWorktimeForTimeInterval(User user, DateTime startDate, DateTime endDate)
		{
			// The manager's values are minutes, for example 480 becomes a TimeSpan of 8 hours.
			// ToDictionary throws if the manager returns the same day twice.
			return _UM4Manager.ZE_GetPlannedWorkTimeInDayRangeForUser((ulong)user.ID, startDate, endDate).ToDictionary(item => item.Key, item => TimeSpan.FromMinutes((double)item.Value));
		}

		[Obsolete("lacks support for different interpretations of ZE-MOD entries, consider using TimeTableDays")]
		public TimeSpan GetPlannedWorkTimeOnDate(User user, DateTime date)
		{
			// Asks for the one-day range; Single throws unless exactly one entry comes back for
			// that date.
			return GetPlannedWorktimeForTimeInterval(user, date, date).Single().Value;
		}

		private User GetUserInfo(long userID)
		{
            // Builds the user from the manager's light record, which is then converted to a
            // Zeiterfassung User.
            return AbsenceManagementConversions.ToZeiterfassungUser(_UM4Manager.GetUserLight((ulong)userID));
        }
		#endregion

		#region Roundtrips

		/// <summary>
		/// The request goes from the requesting user to the first leader of the action's target
		/// user, linked to the action. Medium urgency puts it in the short-term queue.
		/// </summary>
		public TimeTableMessage CreateCorrectionRequestMessage(TimeTableAction action, User requestUser)
		{
			return new TimeTableMessage()
			{
				Type = MessageType.ZE_MSG_CORRECTION_REQUEST,
				SenderParty = MessageParty.ForSingleUser(requestUser.ID),
				LinkedObject = MessageLinkedObject.ForAction(action.ID),
				RecipientParty = MessageParty.ForFirstLeaderOfUser(action.TargetUserID),
				UrgencyLevel = MessageUrgencyLevel.ZE_MSG_URGENCY_MEDIUM,
				CreationDate = GetCurrentSQLTime()
			};
		}

		/// <summary>
		/// The decision messages below (info, accepted, rejected) all go from the deciding user
		/// back to the action's target user. CONFIRM urgency keeps them in the short-term queue.
		/// </summary>
		public TimeTableMessage CreateCorrectionInfoMessage(TimeTableAction action, User decisionUser)
		{
			return new TimeTableMessage()
			{
				Type = MessageType.ZE_MSG_CORRECTION_INFO,
				SenderParty = MessageParty.ForSingleUser(decisionUser.ID),
				LinkedObject = MessageLinkedObject.ForAction(action.ID),
				RecipientParty = MessageParty.ForSingleUser(action.TargetUserID),
				UrgencyLevel = MessageUrgencyLevel.ZE_MSG_URGENCY_CONFIRM,
				CreationDate = GetCurrentSQLTime()
			};
		}

		public TimeTableMessage CreateCorrectionApprovalMessage(TimeTableAction action, User decisionUser)
		{
			return new TimeTableMessage()
			{
				Type = MessageType.ZE_MSG_CORRECTION_ACCEPTED,
				SenderParty = MessageParty.ForSingleUser(decisionUser.ID),
				LinkedObject = MessageLinkedObject.ForAction(action.ID),
				RecipientParty = MessageParty.ForSingleUser(action.TargetUserID),
				UrgencyLevel = MessageUrgencyLevel.ZE_MSG_URGENCY_CONFIRM,
				CreationDate = GetCurrentSQLTime()
			};
		}

		public TimeTableMessage CreateCorrectionRejectionMessage(TimeTableAction action, User decisionUser)
		{
			return new TimeTableMessage()
			{
				Type = MessageType.ZE_MSG_CORRECTION_REJECTED,
				SenderParty = MessageParty.ForSingleUser(decisionUser.ID),
				LinkedObject = MessageLinkedObject.ForAction(action.ID),
				RecipientParty = MessageParty.ForSingleUser(action.TargetUserID),
				UrgencyLevel = MessageUrgencyLevel.ZE_MSG_URGENCY_CONFIRM,
				CreationDate = GetCurrentSQLTime()
			};
		}

		/// <summary>
		/// Sent by the system to all leaders of the stamp's owner and linked to both the issue and
		/// the stamp. Levels ranking above Error in the IssueLevel ordering get IMMEDIATE urgency
		/// and others LOW. Both levels fall in the priority queue, so either way the message is
		/// sent short-term.
		/// </summary>
		public TimeTableMessage CreateIssueNotificationMessage(TimeTableIssue issue, TimeTableEntry timeStamp)
        {
            return new TimeTableMessage()
            {
                Type = MessageType.ZE_MSG_ISSUE_REPORTED,
                SenderParty = MessageParty.ForSystem(),
                LinkedObject = MessageLinkedObject.ForIssueWithStamp(issue, timeStamp.ID),
                RecipientParty = MessageParty.ForAllLeadersOfUser(timeStamp.UserID),
                UrgencyLevel = (issue.GetIssueLevel() > IssueLevel.Error) ? MessageUrgencyLevel.ZE_MSG_URGENCY_IMMEDIATE : MessageUrgencyLevel.ZE_MSG_URGENCY_LOW,
                CreationDate = GetCurrentSQLTime()
            };
        }

        public TimeTableMessage CreateIssueNotificationMessage(TimeTableDayIssue issue, DateTimeOffset date, User user)
		{
            // Day issues have no stamp, so the date and user describe the link, and the message
            // type marks it as a day issue.
            return ZeitstempelService.CreateIssueNotificationMessage(issue, date, user, MessageType.ZE_MSG_DAY_ISSUE_REPORTED);
		}
		#endregion
		
		#region messages

		public void SetMessageSentDate(long messageID, DateTimeOffset sentDate)
		{
			// Each of these setters writes one date field of the stored message, found by its ID.
			// The other fields are left as they are.
			_databaseClient.UpdateMessageSentDate(messageID, sentDate);
		}

		public void SetMessageReadDate(long messageID, DateTimeOffset readDate)
		{
			_databaseClient.UpdateMessageReadDate(messageID, readDate);
		}

		public void SetMessageActedOnDate(long messageID, DateTimeOffset actedOnDate)
		{
			_databaseClient.UpdateMessageActedOnDate(messageID, actedOnDate);
		}

		public void SetMessageObsoletionDate(long messageID, DateTimeOffset obsoletionDate)
		{
			_databaseClient.UpdateMessageObsoletionDate(messageID, obsoletionDate);
		}

        public void InsertTimeTableMessage(TimeTableMessage message)
        {
            // Storage goes through MessageService; the Create* builders above do not insert
            // anything themselves.
            MessageService.InsertMessage(message);
        }

		public IEnumerable<TimeTableMessage> GetPendingShortTermMessages()
		{		
			// Each call reads the unsent messages again. The two pending lists split them with the
			// same test, so together they hold every unsent message and no message appears in
			// both. Where is deferred, so the filter runs when the caller enumerates.
			return _databaseClient.GetMessagesToSend().Where(msg => MessageIsInPriorityQueue(msg));
		}

		public IEnumerable<TimeTableMessage> GetPendingLongTermMessages()
		{
			return _databaseClient.GetMessagesToSend().Where(msg => !MessageIsInPriorityQueue(msg));
		}

		/// <summary>
		/// The eight urgencies listed are the short-term queue. Any other value, including one cast
		/// from an undefined number, falls to default and goes long-term.
		/// </summary>
		public bool MessageIsInPriorityQueue(TimeTableMessage message)
		{
			switch (message.UrgencyLevel)
			{
				case MessageUrgencyLevel.ZE_MSG_URGENCY_IMMEDIATE:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_MEDIUM:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_HIGH:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_LOW:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_CONFIRM:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_WORKFLOW:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_WORKFLOW2:
				case MessageUrgencyLevel.ZE_MSG_URGENCY_ISSUE:
					return true;
				default:
					return false;
			}
		}

		public DateTimeOffset? LastShortTermSentDate()
		{
			// A throwaway message with only UrgencyLevel set lets the priority test run on the
			// urgency keys. The newest date among the matching urgencies is returned, and with no
			// match FirstOrDefault gives the default value.
			return _databaseClient.GetLastSentByUrgency().Where(e => MessageIsInPriorityQueue(new TimeTableMessage() { UrgencyLevel = e.Key })).Select(e => e.Value).OrderByDescending(d => d).FirstOrDefault();
		}

		public DateTimeOffset? LastLongTermSentDate()
		{
			// Mirror of the short-term lookup: the same per-urgency dates, with the priority test
			// negated.
			return _databaseClient.GetLastSentByUrgency().Where(e => !MessageIsInPriorityQueue(new TimeTableMessage() { UrgencyLevel = e.Key })).Select(e => e.Value).OrderByDescending(d => d).FirstOrDefault();
		}

		public IEnumerable<TimeTableMessage> GetMessagesRelatedToAction(long timeTableActionID)
		{
			return _databaseClient.GetMessagesRelatedToAction(timeTableActionID);
		}

		public IEnumerable<TimeTableMessage> GetMessagesRelatedToTimeStamp(long timeStampID)
		{
			return _databaseClient.GetMessagesRelatedToTimeStamp(timeStampID);
		}

		public IEnumerable<TimeTableMessage> GetMessagesRelatedToDayIssues(long userID)
		{
			return _databaseClient.GetMessagesRelatedToDayIssues(userID);
		}

		#endregion

		#region State/Stats

        /// <summary>
        /// Stores when the night check last ran for the employee, through EinstellungenService, and
        /// passes its result on.
        /// </summary>
        public bool LetzteNachtpruefungSpeichern(ulong MitarbeiterId, System.DateTimeOffset Zeitpunkt)
        {
            return EinstellungenService.LetzteNachtpruefungSpeichern(MitarbeiterId, Zeitpunkt);
        }
		#endregion

		#region TimeTable Entries

		public IEnumerable<TimeTableEntry> GetTimeStampsInDayRange(LoginInfo session, DateTimeOffset startDate, DateTimeOffset endDate)
		{
			// Session overload for the logged user.
			return GetTimeStampsInDayRange(session.LoggedUser, startDate, endDate);
		}

		public IEnumerable<TimeTableEntry> GetTimeStampsInDayRange(User user, DateTimeOffset startDate, DateTimeOffset endDate)
		{
            return ZeitstempelService.GetTimeStampsInDayRange(user, startDate, endDate);
		}

        public List<TimeTableEntryPair> GetTimeStampPairsInDayRange(long userId, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            // The stamps are ordered by time through TimeBasedTimeTableEntryComparer, so the loop
            // always takes the earliest remaining one. A SortedSet keeps only one of any two
            // entries that the comparer reports as equal.
            var timeStamps = new SortedSet<TimeTableEntry>(_databaseClient.GetTimeStampsForDayRangePairs(userId, startDate, endDate), new TimeBasedTimeTableEntryComparer());
            var pairList = new List<TimeTableEntryPair>();

            while (timeStamps.Any())
            {
                // The earliest stamp is taken out of the set before it is matched, so each stamp
                // ends up in exactly one pair.
                var cur = timeStamps.First();
                timeStamps.Remove(cur);

                // An end stamp with no earlier open start of the same type becomes a pair with a
                // null start.
                if (!cur.IsStart)
                {
                    pairList.Add(new TimeTableEntryPair { StartEntry = null, EndEntry = cur });
                    continue;
                }

                // The first later end stamp of the same time type closes the start, and ends of
                // other types are left for their own starts. Example: start A 8:00, start B 9:00,
                // end B 10:00, end A 12:00 gives A 8:00–12:00, then B 9:00–10:00. With no matching
                // end, EndEntry stays null.
                var end = timeStamps.FirstOrDefault(m => !m.IsStart && m.Type.ID == cur.Type.ID);
                if (end != null) timeStamps.Remove(end);
                // Pairs are added in the order of their first stamp's time.
                pairList.Add(new TimeTableEntryPair { StartEntry = cur, EndEntry = end });
            }

            return pairList;
        }

		#endregion

		#region TimeTable Actions

		public TimeTableAction GetTimeTableAction(long timeTableActionID)
		{
			return _databaseClient.GetTimeTableActionByID(timeTableActionID);
		}

		#endregion

		#region TimeTableDays

		public List<TimeTableDay> GetWorkDayDataForTimeInterval(User user, DateTimeOffset startDate, DateTimeOffset endDate, bool isCheckStatus = false)
		{
			// A missing org unit, or one with an empty name, is filled from the employee's first
			// department. This changes the User object the caller passed in. With no departments
			// the user stays unchanged, and a null name does not count as empty here.
			if (user.OrgUnit == null || user.OrgUnit != null && user.OrgUnit.Name == String.Empty)
			{
				var abteilungen = MitarbeiterService.GetAbteilungenDesMitarbeiters((ulong)user.ID);
				foreach (var abteilung in abteilungen)
				{
					var orgUnit = new OrganisationalUnit();
					orgUnit.ID = abteilung.ID;
					orgUnit.Name = abteilung.name;
					user.OrgUnit = orgUnit;
					// break keeps only the first department listed.
					break;
				}
			}
			// The fourth argument is always true here. Only isCheckStatus comes from the caller.
			return ArbeitstagService.GetWorkDayDataForTimeInterval(user, startDate, endDate, true, isCheckStatus);
		}

        /// <summary>As the overload below, for a caller without a worker that can be cancelled.</summary>
        public UserAccountStats GetCurrentUserAccountStats(User user, ref Dictionary<DateTime, TimeSpan> saldenDerMonateCache)
        {
            // The local flag is false, so the overload below never returns null early because of
            // cancellation.
            bool isWorkerCancel = false;
            return GetCurrentUserAccountStats(user, ref saldenDerMonateCache, ref isWorkerCancel);
        }

        public UserAccountStats GetCurrentUserAccountStats(User user, ref Dictionary<DateTime, TimeSpan> saldenDerMonateCache, ref bool isWorkerCancel)
        {
            // The cancellation flag is read only on entry, and a cancel raised later during the
            // lookups is not seen by this call.
            if (isWorkerCancel)
            {
                return null;
            }
            var mitarbeiter = SingletonBusinessFacade.Instance.GetMitarbeiter((ulong)user.ID);
            // The settings are loaded and attached to the employee before the month values use it.
            // Employees with time tracking switched off get null.
            mitarbeiter.Einstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen((ulong)user.ID);
            if(!mitarbeiter.Einstellungen.ZeiterfassungAktiv)
            {
                return null;
            }

            bool itIsRelevant = true;      // Tag als Arbeitstag zählen, auch wenn Zeiten 0 sind
            // A one-day range for today; SingleOrDefault returns null if no day comes back and
            // throws if several come back. itIsRelevant goes in as isCheckStatus.
            var tm = GetWorkDayDataForTimeInterval(user, DateTime.Today, DateTime.Today, itIsRelevant).SingleOrDefault();
            if (tm == null)
                return null;

            // The month values are for the month of the current time, and their account figures
            // are in hours. A null result leaves no balance to show, so the method returns null.
            var MonatsWerte = MonatsWerteService.GetMonatsWerte(mitarbeiter, DateTimeUtil.GetFirstDayOfMonth(DateTime.Now), false);
            if (MonatsWerte == null)
                return null;

            TimeSpan Sal1;
            // A global setting decides whether today's balance is already added to the total.
            // Example: StandardkontoAktuell 12.5 gives 12h30m, and today's balance of −1h then
            // makes it 11h30m.
            if (GlobalCache.Instance.GlobaleEinstellungen.AktTagImSaldoBeruecksichtigen)
            {
                Sal1 = TimeSpan.FromHours(MonatsWerte.StandardkontoAktuell) + tm.TotalWorkTimeBalance;
            }
            else
            {
                Sal1 = TimeSpan.FromHours(MonatsWerte.StandardkontoAktuell);
            }

            TimeSpan Sal2;

            // A negative actual-time sum is clamped to zero before it is shown. Example: −0:15 is
            // shown as 0:00.
            if (tm.ActualWorkTimeSum < new TimeSpan(0))
            {
                Sal2 = new TimeSpan(0);
            }
            else
            {
                Sal2 = tm.ActualWorkTimeSum;
            }

            UserAccountStats userAccountStats = new()
            {
                TodayPlannedWorkTime = tm.UserDisplayPlannedWorkTime,
                TodayActualWorkTime = Sal2,
                AccumulatedWorkTimeBalance = Sal1,
                RemainingLeaveInDays = GetRemainingLeaveOfUserInDays(user, DateTime.Today)
            };
            // When time has been worked today, worked and planned time are blue, and the remaining
            // time is green or red by the sign of today's balance. With nothing worked, all three
            // are orange.
            if (userAccountStats.TodayActualWorkTime > new TimeSpan(0))
            {
                userAccountStats.htmlArbeitsZeitForeground = "#0B60AC";
                userAccountStats.htmlGeleistetZeitForeground = "#0B60AC";
                if (userAccountStats.TodayWorkTimeBalance >= TimeSpan.Zero)
                    userAccountStats.htmlNochZeitForeground = "#008700";
                else
                    userAccountStats.htmlNochZeitForeground = "#A00000";
            }
            else
            {
                userAccountStats.htmlArbeitsZeitForeground = "#ff8c00";
                userAccountStats.htmlGeleistetZeitForeground = "#ff8c00";
                userAccountStats.htmlNochZeitForeground = "#ff8c00";
            }
            // Zero counts as a non-negative total, so a balance of exactly 0 is green.
            if (userAccountStats.AccumulatedWorkTimeBalance >= TimeSpan.Zero)
                userAccountStats.htmlGesamtSaldoForeground = "#008700";
            else
                userAccountStats.htmlGesamtSaldoForeground = "#A00000";

            userAccountStats.htmlRestUtlaubForeground = "#0B60AC";


            // The stats are passed by ref, so NettoZeitKorrektur may change or replace them. The
            // colours above were chosen from the values before this call.
            NettoZeitKorrektur.UserStatsKorrektur(user, ref userAccountStats);

            return userAccountStats;
        }

        public DateTime GetLetztenAbgeschlossenenMonatVorDemTag(long mitarbeiterId, DateTime date)
        {
            // Passes the employee and date to UeberstundenService and returns its month unchanged.
            return UeberstundenService.GetLetztenAbgeschlossenenMonatVorDemTag(mitarbeiterId, date); 
        }
        #endregion

        #region Projects and Types

        public IEnumerable<TimeTableType> GetTimeTypes()
		{
			return _databaseClient.GetTimeTypes();
		}

        /// <summary>
        /// Gibt die für den Benutzer freigegebenen Zeittypen zurück.
        /// </summary>
        /// <param name="kundeId">[optional] Ist die KundeId = 0 werden die Pojekte unabhängig vom Kunden zurückgegegeben, ansonsten nur die Projekte 
        /// die dem zugewiesenen Kunden für diesen Benutzer entsprechen.</param>
        /// <param name="userId">[optional] Die ID des Benutzers für den die Zeittypen eingeschränkt werden sollen. Wird der Parameter nicht 
        /// übergeben, so werden die Projekte für den zurzeit am Client angemeldeten Benutzer ermittelt.</param>
        /// <returns>Gibt eine Liste der Zeittypen zurück die der Benutzer ansprechen darf.</returns>
        public IEnumerable<TimeTableType> GetTimeTypesActUser(ulong kundeId = 0,  ulong? userId = null)
        {
            // Delegates to ZeitTypService, which picks the current client user when userId is
            // null.
            return ZeitTypService.GetTimeTypes4ActUser(kundeId, userId);
        }

        public IEnumerable<TimeTableType> GetTimeTypesUser(ulong mitarbeiterId)
        {
            // Per-employee variant, for when the employee is known and not the logged user.
            return ZeitTypService.GetTimeTypes4User(mitarbeiterId);
        }

        public IEnumerable<TimeTableType> GetAvailableTimeTypes(long userID, int projectID)
		{
			return GetTimeTypes();
		}

		public TimeTableProject GetTimeProjectByID(int projectID)
		{
			// Reads one project by its ID from the database client.
			return _databaseClient.GetTimeProjectByID(projectID);
		}

		public IEnumerable<TimeTableProject> GetTimeProjects()
		{
			return _databaseClient.GetTimeProjects();
		}

        /// <summary>
        /// Gibt die Projekte des *aktuell am System angemeldeten Benutzers* zurück. Projekte die nicht explizit zugewisesen wurden
        /// sind für alle zugänglich (wenn sie nicht explizit gesperrt werden).
        /// </summary>
        /// <param name="kunde">[optional]Ist die Kunde == null werden die Pojekte unabhängig vom Kunden zurückgegegeben,
        /// ansonsten nur die Projekte die dem zugewiesenen Kunden für den aktuell am System angemeldeten Benutzer
        /// entsprechen.</param>
        /// <param name="userId">[optional] Kann die Benutzer ID des Benutzers für den die Projekte ermittelt werden sollen angegeben werden.
        /// Wird die userId nicht angegeben, so werden für den aktuell am System angemeldeten Benutzer ermittelt.</param>
        /// <returns>Gibt eine Liste der Projekte die der benutzer ansprechen darf.</returns>
        public IEnumerable<TimeTableProject> GetTimeProjectsUser(Kunde kunde = null, ulong? userId = null)
        {
            // Delegates to ProjektService for the logged user, or for userId when it is given.
            return ProjektService.GetTimeProjects4ActUser(kunde, userId);
        }
        public IEnumerable<TimeTableProject> GetTimeProjectsUser(ulong mitarbeiterId, Kunde kunde = null)
        {
            // Same lookup for a given employee. The arguments are passed to the service in the
            // other order.
            return ProjektService.GetTimeProjects4User(kunde, mitarbeiterId);
        }

        public IEnumerable<TimeTableProject> GetAvailableTimeProjects(long userID)
        {
            return GetTimeProjects();
        }
        #endregion

        #region users

        public List<User> GetVisibleUsers()
        {
            // MitarbeiterService decides which users count as visible.
            return MitarbeiterService.GetVisibleUsers();
        }

        public List<User> GetVisibleUsersAndAliases()
        {
            return MitarbeiterService.GetVisibleUsersAndAliases();
        }

       
        public IEnumerable<User> GetSubordinateUsersForUser(long userID, bool ignoreInherited)
		{
			// The manager's users are converted lazily as the caller enumerates. ignoreInherited
			// is passed on unchanged.
			return _UM4Manager.ZE_GetSubordinateUsersForUser((ulong)userID, ignoreInherited).Select(au => AbsenceManagementConversions.ToZeiterfassungUser(au));
		}

		public IEnumerable<OrganisationalUnit> GetSubordinateUnitsForUser(long userID, bool ignoreInherited)
		{
			// Same pattern as the subordinate users, converting organisational units.
			return _UM4Manager.ZE_GetSubordinateUnitsForUser((ulong)userID, ignoreInherited).Select(ou => AbsenceManagementConversions.ToZeiterfassungOrganisationalUnit(ou));
		}

		public User GetUserByID(long userID, bool getExclusion = false,  bool getRegion = false, bool getDeputy = true, bool getNTSID = false,  bool isWithoutCache = false)
		{
            // The flags go straight to the manager, and by default deputy data is loaded while
            // cache bypass is off.
            return AbsenceManagementConversions.ToZeiterfassungUser(_UM4Manager.GetUser((ulong)userID, getExclusion, getRegion, getDeputy, getNTSID, isWithoutCache));
        }

        /// <summary>
        /// [AUTH] Hat eingeloggter User das 'organizer'-Right für mind einen Unit?
        /// </summary>
        public bool IstMitarbeiterAbteilungsleiter()
        {
            // Delegates the organizer-right check for the logged user to MitarbeiterService.
            return MitarbeiterService.IstMitarbeiterAbteilungsleiter();
        }

        /// <summary>
        /// Ist der eingeloggte User berechtigt, andere User einzusehen/bearbeiten?
        /// </summary>
        public bool LoggedUserCanViewOrEditUsers()
        {
            return MitarbeiterService.LoggedUserCanViewOrEditUsers();
        }

        /// <summary>
        /// [AUTH] Hat der eingeloggte User das übergebene Recht?
        /// </summary>
        public bool HatBerechtigung(string Berechtigung)
        {
            return MitarbeiterService.HatBerechtigung(Berechtigung);
        }

        /// <summary>
        /// [AUTH] Mitarbeiter suchen
        /// </summary>
        public List<Mitarbeiter> SucheMitarbeiter(MitarbeiterSuche dto)
        {
            return MitarbeiterService.SucheMitarbeiter(dto);
        }
        #endregion

        #region orgunits
		public List<OrganisationalUnit> GetVisibleOrganisationalUnits()
		{
			// The authorised unit tree is flattened to a single list, and each node is converted
			// through AbteilungDB.
			return _UM4Manager.AuthOrgUnits.FlattenTree().ConvertAll(ou => AbteilungDB.GetZeiterfassungAbteilung(ou));
		}
		public List<TreeOrganisationalUnit> GetOrganisationalUnitTree()
		{
			// Unlike the flat list above, this uses the full unit tree and not only the authorised
			// units. Each top-level node goes through the tree conversion.
			return _UM4Manager.GetFullOrgUnitTree()
				.ConvertAll(au => AbsenceManagementConversions.ToZeiterfassungTreeOrganisationalUnit(au));
        }
        #endregion
    }
}
