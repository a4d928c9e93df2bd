using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// One absence or calendar entry of a user (a row of CalendarEntry). Its status is the
    /// ChangeID of the newest change in ChangeEntries, which are kept oldest first.
    /// </summary>
    [Serializable]
    public class CalendarEntry
    {
        /// <summary>
        /// An entry not saved yet: an empty type and a user without ID until the caller sets them.
        /// </summary>
        public CalendarEntry()
        {
            Type = new CalendarEntryType();
            User = new AbsenceUser();
        }

        /// <summary>
        /// The readers pass the row's columns; changeEntries is taken over as the list of the
        /// entry (an entry cut for calculation shares its changes with the original).
        /// </summary>
        public CalendarEntry(DateTime entryStart, DateTime entryEnd, ulong id, CalendarEntryType type, AbsenceUser user,
            string caption = "", AbsenceUser deputy = null, CalendarEntryDayTime entryDayTime = null, int overTimeMinutes = 0,
            CalendarEntryChangeList changeEntries = null, string comment = "")
        {
            EntryStart = entryStart;
            EntryEnd = entryEnd;
            ID = id;
            Type = type;
            User = user;
            Caption = caption;
            Deputy = deputy;
            EntryDayTime = entryDayTime;
            OverTimeMinutes = overTimeMinutes;
            if (changeEntries != null)
                ChangeEntries = changeEntries;
            Comment = comment;
        }

        public ulong ID { get; set; }
        public CalendarEntryType Type { get; set; }
        public AbsenceUser User { get; set; }

        /// <summary>
        /// The owner's ID as read from the row; set by loaders that do not load the whole user.
        /// </summary>
        public ulong UserID { get; set; }

        public DateTime EntryStart { get; set; }
        public DateTime EntryEnd { get; set; }
        /// <summary>All day unless set, as the database stores an entry saved without one.</summary>
        public CalendarEntryDayTime EntryDayTime { get; set; } = new CalendarEntryDayTime("ALL_DAY", "");
        public string Caption { get; set; } = string.Empty;
        public string Comment { get; set; } = string.Empty;

        /// <summary>
        /// Text the reports show for the entry: the caption, or the type's name without one.
        /// </summary>
        public string DisplayText
        {
            get
            {
                if (!string.IsNullOrEmpty(Caption))
                    return Caption;
                return Type != null ? Type.AbsName : string.Empty;
            }
        }

        public AbsenceUser Deputy { get; set; }
        public AbsenceUser Deputy2 { get; set; }
        public AbsenceUser Deputy3 { get; set; }
        public AbsenceUser Deputy4 { get; set; }
        public AbsenceUser Deputy5 { get; set; }

        public DeputyStatus deputyStatus1 { get; set; }
        public DeputyStatus deputyStatus2 { get; set; }
        public DeputyStatus deputyStatus3 { get; set; }
        public DeputyStatus deputyStatus4 { get; set; }
        public DeputyStatus deputyStatus5 { get; set; }

        /// <summary>
        /// Number of deputies set (Deputy to Deputy5 with an ID above 0).
        /// </summary>
        public int DeputyCount
        {
            get { return Deputies().Count(d => d.Item1 != null && d.Item1.ID > 0); }
        }

        public CalendarEntryChangeList ChangeEntries { get; set; } = new CalendarEntryChangeList();

        /// <summary>
        /// The newest change (its ChangeID is ActualStatus); an entry without changes is not saved
        /// yet and stands where CREATE puts it.
        /// </summary>
        public CalendarEntryChange Status
        {
            get
            {
                if (ChangeEntries == null || ChangeEntries.Count == 0)
                    return new CalendarEntryChange("CREATE");
                return ChangeEntries[ChangeEntries.Count - 1];
            }
        }

        /// <summary>
        /// ChangeID of the newest change (CREATE, PLAN, APPLICATION, APPROVAL, PARTIALAPPROVAL,
        /// DEPUTYAPPROVAL, DISAPPROVAL, CANCELAPPLICATION, CANCELATION ...).
        /// </summary>
        public string ActualStatus
        {
            get { return Status.ChangeID ?? string.Empty; }
        }

        /// <summary>
        /// The newest change that was stored, i.e. not a VIRTUAL one added only for a calculation.
        /// </summary>
        public CalendarEntryChange LastNonVirtualChange
        {
            get
            {
                if (ChangeEntries == null)
                    return null;
                return ChangeEntries.LastOrDefault(c => c.ChangeID != "VIRTUAL");
            }
        }

        /// <summary>Display text of the current status: the newest change's label, or its ChangeID without one.</summary>
        public string ActualStatusString
        {
            get
            {
                if (ChangeEntries == null || ChangeEntries.Count == 0)
                    return string.Empty;
                var last = ChangeEntries[ChangeEntries.Count - 1];
                return string.IsNullOrEmpty(last.Label) ? last.ChangeID : last.Label;
            }
        }

        /// <summary>Status text the web module shows instead of ActualStatus.</summary>
        public string ActualStatusForWeb { get; set; }
        public string ActualStatusWebString { get; set; }

        /// <summary>Status the web module requests for a new entry (APPLICATION, APPROVAL ...).</summary>
        public string BeatragtStatus { get; set; }

        /// <summary>The web module sets it for entries that time tracking books itself.</summary>
        public bool ZESpecialHandling { get; set; }

        /// <summary>Approved: the entry is in force.</summary>
        public bool IsCompleted
        {
            get { return Status.isKAction2Error; }
        }

        /// <summary>Sent and waiting for a decision.</summary>
        public bool IsPending
        {
            get { return Status.isKAction2Warning; }
        }

        /// <summary>Only planned, not yet sent as an application.</summary>
        public bool IstNochNichtAbgeschickt
        {
            get { return ActualStatus == "PLAN"; }
        }

        /// <summary>Not decided yet: planned or waiting for a decision.</summary>
        public bool IstPending
        {
            get { return IsPending || IstNochNichtAbgeschickt; }
        }

        /// <summary>Disapproved or cancelled: the entry no longer counts.</summary>
        public bool IsDeleted
        {
            get { return ActualStatus == "DISAPPROVAL" || ActualStatus == "CANCELATION"; }
        }

        public int ApproveCount { get; set; }
        public ulong SerialID { get; set; }
        public int GroupId { get; set; }
        public DateTime EntryTimeStamp { get; set; }
        public bool SubtractedFromZE { get; set; }

        /// <summary>The first day is taken from noon (afternoon only).</summary>
        public bool StartNachmittag { get; set; }

        /// <summary>The last day ends at noon (morning only).</summary>
        public bool EndVormittag { get; set; }

        /// <summary>Calculated days of the entry with the share each day is charged.</summary>
        public List<CalendarEntryDay> EntryDays { get; set; } = new List<CalendarEntryDay>();

        private DateTime? _cutStart;
        private DateTime? _cutEnd;

        /// <summary>
        /// Start of the part of the entry a loader's date range covers; EntryStart while no
        /// loader has set it.
        /// </summary>
        public DateTime CutStart
        {
            get { return _cutStart ?? EntryStart; }
            set { _cutStart = value; }
        }

        /// <summary>End of the part the loader's date range covers; EntryEnd while not set.</summary>
        public DateTime CutEnd
        {
            get { return _cutEnd ?? EntryEnd; }
            set { _cutEnd = value; }
        }

        /// <summary>Set on copies cut for a calculation.</summary>
        public bool ManualIfNoDays { get; set; }

        /// <summary>Set by the holiday loader on entries of days without work.</summary>
        public bool IsWorkFree { get; set; }

        /// <summary>Overtime of the entry in minutes (the overTimeMinutes column).</summary>
        public int OverTimeMinutes { get; set; }

        /// <summary>Same value as OverTimeMinutes, under the name the time tracking uses.</summary>
        public int OverTime
        {
            get { return OverTimeMinutes; }
            set { OverTimeMinutes = value; }
        }

        /// <summary>The overtime was entered by hand rather than taken from the day's work time.</summary>
        public bool IstOverTimeCustom { get; set; }

        /// <summary>Overtime minutes to carry over into a copy of the entry.</summary>
        public int GetOverTimeRichtigWerte()
        {
            return OverTimeMinutes;
        }

        /// <summary>First day from which time tracking must recalculate, if earlier than the entry.</summary>
        public DateTime? DateForReCalculation { get; set; }

        /// <summary>The month of the entry is closed in time tracking.</summary>
        public bool MonatAbgeschlossen { get; set; }

        // The columns of the payments overview. They keep their types, so sorting a column orders
        // by date and by number.

        /// <summary>The entry's day.</summary>
        public DateTime Tag
        {
            get { return EntryStart.Date; }
        }

        /// <summary>The name of the entry's type.</summary>
        public string Art
        {
            get { return Type != null ? Type.AbsName : string.Empty; }
        }

        /// <summary>The overtime in hours, e.g. 90 minutes give 1.5.</summary>
        public double Stunden
        {
            get { return OverTimeMinutes / 60.0; }
        }

        public string Kommentar
        {
            get { return Comment; }
        }

        /// <summary>Full name of the user who made the first change; empty without one.</summary>
        public string Erfasser
        {
            get
            {
                var first = ChangeEntries != null ? ChangeEntries.FirstOrDefault() : null;
                return first != null && first.ChangerUser != null ? first.ChangerUser.UserFullName : string.Empty;
            }
        }

        /// <summary>Time of the first change; null without one.</summary>
        public DateTime? Erfasst
        {
            get
            {
                var first = ChangeEntries != null ? ChangeEntries.FirstOrDefault() : null;
                return first != null ? first.ChangeDate : (DateTime?)null;
            }
        }

        /// <summary>Calendar days from the first to the last day, the end day included; half days count 0.5.</summary>
        public decimal TotalLengthInDays
        {
            get
            {
                decimal days = (EntryEnd.Date - EntryStart.Date).Days + 1;
                if (days == 1)
                    return IsFirstDayAfternoon || IsLastDayMorning() ? 0.5m : 1m;
                if (IsFirstDayAfternoon)
                    days -= 0.5m;
                if (IsLastDayMorning())
                    days -= 0.5m;
                return days;
            }
        }

        /// <summary>Sum of the day shares in EntryDays (work-free days are not in it).</summary>
        public decimal TotalLengthInWorkDays
        {
            get { return EntryDays == null ? 0m : EntryDays.Sum(d => d.DayMultiplier); }
        }

        /// <summary>Days charged to the leave account: work days times the type's charge value.</summary>
        public decimal TotalChargeValueInDays
        {
            get { return TotalLengthInWorkDays * ChargeValue(); }
        }

        /// <summary>Charged days that fall into the year the entry starts in.</summary>
        public decimal TotalChargeValueInDaysStartYear
        {
            get
            {
                var year = EntryStart.Year;
                return GetChargeValueInTimeRange(AbsenceManagementUtil.StartOfYear(year), AbsenceManagementUtil.EndOfYear(year), DateTime.MinValue);
            }
        }

        /// <summary>
        /// Charged days of the entry between rangeStart and rangeEnd (both included). Days before
        /// notBefore are left out; DateTime.MinValue leaves nothing out.
        /// </summary>
        public decimal GetChargeValueInTimeRange(DateTime rangeStart, DateTime rangeEnd, DateTime notBefore)
        {
            if (EntryDays == null)
                return 0m;
            var days = EntryDays.Where(d => d.DayDate.Date >= rangeStart.Date && d.DayDate.Date <= rangeEnd.Date && d.DayDate.Date >= notBefore.Date);
            return days.Sum(d => d.DayMultiplier) * ChargeValue();
        }

        /// <summary>The entry starts at noon of its first day.</summary>
        public bool IsFirstDayAfternoon
        {
            get { return StartNachmittag || (EntryDayTime != null && EntryDayTime.ID == "AFTERNOON"); }
        }

        /// <summary>The entry ends at noon of its last day.</summary>
        public bool IsLastDayMorning()
        {
            return EndVormittag || (EntryDayTime != null && EntryDayTime.ID == "MORNING");
        }

        /// <summary>
        /// Day part the entry covers on the given day: AFTERNOON on a first day taken from noon,
        /// MORNING on a last day ending at noon, otherwise the entry's own day time.
        /// </summary>
        public string GetEntryDayTimeWitcCustom(DateTime day)
        {
            if (StartNachmittag && day.Date == EntryStart.Date)
                return "AFTERNOON";
            if (EndVormittag && day.Date == EntryEnd.Date)
                return "MORNING";
            return EntryDayTime != null ? EntryDayTime.ID : "ALL_DAY";
        }

        /// <summary>The day lies within the entry's first and last day.</summary>
        public bool IsOnDate(DateTime day)
        {
            return day.Date >= EntryStart.Date && day.Date <= EntryEnd.Date;
        }

        /// <summary>
        /// The periods overlap. A date without time stands for its whole day (the last day
        /// included), or for its half when the entry starts in the afternoon or ends in the
        /// morning; times of day (overtime) count as they are. The same entry (same ID above 0)
        /// never collides with itself; with ignoreDeleted a disapproved or cancelled entry does
        /// not collide.
        /// </summary>
        public bool collidesWith(CalendarEntry other, bool ignoreDeleted)
        {
            if (other == null)
                return false;
            if (ID > 0 && other.ID == ID)
                return false;
            if (ignoreDeleted && (IsDeleted || other.IsDeleted))
                return false;
            return PeriodStart() < other.PeriodEnd() && other.PeriodStart() < PeriodEnd();
        }

        private DateTime PeriodStart()
        {
            return EntryStart.TimeOfDay == TimeSpan.Zero && IsFirstDayAfternoon ? EntryStart.AddHours(12) : EntryStart;
        }

        private DateTime PeriodEnd()
        {
            return EntryEnd.TimeOfDay != TimeSpan.Zero ? EntryEnd : EntryEnd.AddHours(IsLastDayMorning() ? 12 : 24);
        }

        /// <summary>The user gave a partial approval of this entry (one of several needed).</summary>
        public bool HasPartialApprovalBy(User user)
        {
            if (user == null || ChangeEntries == null)
                return false;
            return ChangeEntries.Any(c => c.ChangeID == "PARTIALAPPROVAL" && c.ChangerUser != null && c.ChangerUser.ID == user.ID);
        }

        /// <summary>The user is one of the entry's deputies.</summary>
        public bool isDeputy(ulong userId)
        {
            return Deputies().Any(d => d.Item1 != null && d.Item1.ID == userId);
        }

        /// <summary>The user is one of the deputies and that deputy's answer is the given status.</summary>
        public bool isDeputyAndStatus(ulong userId, DeputyStatus status)
        {
            return Deputies().Any(d => d.Item1 != null && d.Item1.ID == userId && d.Item2 == status);
        }

        /// <summary>
        /// Deputies must approve first: the global DEPUTY_MUST_APPROVE is on, the entry has a
        /// deputy and its type activates deputies. The second argument is not used.
        /// </summary>
        public bool isStellvetreterMussGenehmigt(bool deputyMustApprove, object unused = null)
        {
            return deputyMustApprove && DeputyCount > 0 && (Type == null || Type.IsStellvertreterAktiviert);
        }

        /// <summary>Deputies are only informed: they exist but need not approve.</summary>
        public bool isInfoNachtichtSoll(bool deputyMustApprove)
        {
            return DeputyCount > 0 && !isStellvetreterMussGenehmigt(deputyMustApprove);
        }

        /// <summary>The entry's type makes a deputy obligatory for this user.</summary>
        public bool isStellvetreterMussSein(User user)
        {
            return Type != null && Type.DeputyActivation != DeputyTypesOfActivation.NONE && user != null && user.SubstitutionRequired;
        }

        /// <summary>The entry's type allows a deputy for this user.</summary>
        public bool isStellvetreterKann(User user)
        {
            return Type != null && Type.DeputyActivation != DeputyTypesOfActivation.NONE && user != null;
        }

        /// <summary>A copy sharing the referenced type, users, changes and days.</summary>
        public CalendarEntry ShallowClone()
        {
            return (CalendarEntry)MemberwiseClone();
        }

        public override string ToString()
        {
            return string.Format("ID: {0} {1} - {2} {3}", ID, EntryStart, EntryEnd, ActualStatus);
        }

        private decimal ChargeValue()
        {
            return Type != null ? Type.ChargeValue : 1m;
        }

        private IEnumerable<Tuple<AbsenceUser, DeputyStatus>> Deputies()
        {
            yield return Tuple.Create(Deputy, deputyStatus1);
            yield return Tuple.Create(Deputy2, deputyStatus2);
            yield return Tuple.Create(Deputy3, deputyStatus3);
            yield return Tuple.Create(Deputy4, deputyStatus4);
            yield return Tuple.Create(Deputy5, deputyStatus5);
        }
    }
}
