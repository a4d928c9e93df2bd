using System;
using System.Linq;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data.Interfaces;
using System.Runtime.Serialization;
using System.Diagnostics;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Stammdaten für einen User während einem bestimmten Tag
	/// </summary>
	[Serializable]
	[DataContract]
	public class TimeTableDay : IHyperlinkObject
	{
		/// <summary>
		/// Der betreffende Tag
		/// </summary>
		[DataMember]
		public DateTimeOffset Date { get; set; }
		/// <summary>
		/// Der User für diesen Tag
		/// </summary>
		[DataMember]
		public User User { get; set; }
		/// <summary>
		/// Die Calendar Entries für diesen Tag
		/// </summary>
		[DataMember]
		public List<TimeTableDayEvent> CalendarEntries { get; } = new List<TimeTableDayEvent>();
		/// <summary>
		/// Die Feiertage, die auf diesen Tag fallen
		/// </summary>
		[DataMember]
		public List<TimeTableHoliday> Holidays { get; } = new List<TimeTableHoliday>();
		/// <summary>
		/// Die Wochenregel für die Arbeitszeit an diesem z.B. Wochentag
		/// </summary>
		[DataMember]
		public TimeSpan WeekRuleWorkTime { get; set; }
		/// <summary>
		/// true, wenn ein Arbeitstag laut Wochenregel ist. Für ungeregelte days off false!
		/// </summary>
		public bool IsWeekRuleWorkDay
		{
			// A day with no work time in the week rule, or a negative one, is not a work day.
			get { return this.WeekRuleWorkTime.TotalSeconds > 0; }
		}
		/// <summary>
		/// Die Regelarbeitszeit an diesem Tag, je nach Feiertagsregeln (z.B. 0 bei Feiertagen)
		/// </summary>
		[DataMember]
		public TimeSpan RegularWorkTime
		{
			// With no holidays the factor is 1; with several, the smallest multiplier wins, e.g.
			// 8h with holidays at 0.5 and 0 gives 0.
			get { return TimeSpan.FromSeconds(this.WeekRuleWorkTime.TotalSeconds * this.Holidays.Select(hd => hd.Multiplier).DefaultIfEmpty(1).Min()); }
			private set { }
		}
		/// <summary>
		/// true, wenn laut kumpulierter Wochenregel & Feiertagsregel eigentlich Arbeit vorgenommen werden sollen (sollte das missachtet werden, kommt ein arbeitstagsloser Tag raus)
		/// </summary>
		public bool IsRegularWorkDay
		{
			get { return this.RegularWorkTime.TotalSeconds > 0; }
		}
		/// <summary>
		/// Die Arbeitszeit-Plandauer für den Tag (Summe)
		/// </summary>
		[DataMember]
		public TimeSpan AccountPlannedWorkTime
		{
			get { return this.CalculatePlannedWorkTime(true); }
			private set { }
		}
		/// <summary>
		/// Die Arbeitszeit-Plandauer für den Tag um ggf vorhandene ZE Tage angepasst (z.B. 1 ZE => 0 Min Plannedworktime); AG möchte ZE Tage als Überstunden sehen
		/// </summary>
		[DataMember]
		public TimeSpan UserDisplayPlannedWorkTime
		{
			get { return this.CalculatePlannedWorkTime(false); }
			private set { }
		}
		/// <summary>
		/// Berechnet die Plan-Arbeitszeit, ggf. mit ignorieren von ZE Tagen
		/// </summary>
		/// <param name="ignoreZeMod"></param>
		/// <returns></returns>
		private TimeSpan CalculatePlannedWorkTime(bool ignoreZeMod)
		{
			var plan = new TimeSpan();
			// Absences with a fixed SollZeit override every other rule; when several are present,
			// the last one in the list is used.
			var sollZeitModifier = CalendarEntries.Where(ce => ce.Class == EventClass.AbsenceMitSollZeit && ce.SollZeit.HasValue).ToList();

			if (sollZeitModifier.Count > 0) {
				foreach (var ce in sollZeitModifier) {
					plan = ce.SollZeit.Value;
				}

				return plan;
			}

			// Same smallest-multiplier rule as RegularWorkTime; 1 when no holidays apply.
			var mulitplier = this.Holidays.Select(hd => hd.Multiplier).DefaultIfEmpty(1).Min();

			// For the account value, ZE entries are not treated as absences, so they reduce only
			// the display plan and show up as overtime in the account balance.
			var modifier = CalendarEntries.Where(ce => (ignoreZeMod ? ce.Class != EventClass.ZeDays && ce.Class != EventClass.ZeTimeFromTo : true) && !ce.IsWorkTime);
			var workHourEntries = CalendarEntries.Where(ce => ce.IsWorkTime);

			var fromMorning = workHourEntries.Any(ce => ce.TimeType == EventTimeTypes.MorningEntry || ce.TimeType == EventTimeTypes.AllDay);
			var toAfternoon = workHourEntries.Any(ce => ce.TimeType == EventTimeTypes.AfternoonEntry || ce.TimeType == EventTimeTypes.AllDay);

			var modifierFromMorning = modifier.Any(ce => ce.TimeType == EventTimeTypes.MorningEntry || ce.TimeType == EventTimeTypes.AllDay);
			var modifierToAfternoon = modifier.Any(ce => ce.TimeType == EventTimeTypes.AfternoonEntry || ce.TimeType == EventTimeTypes.AllDay);

			double planMulitplier;

			// Half-day splitting only applies on ordinary days. On a holiday day the multiplier is
			// used as is, and absences are ignored.
			if (mulitplier == 1d)
			{
				// Each half counts 0.5 if work time covers it, 0 if an absence covers it, else
				// half the multiplier. For example, 8h with a morning absence only gives 0 + 0.5 =
				// 0.5, so 4h.
				planMulitplier = 
					(fromMorning ? 0.5d : modifierFromMorning ? 0 : mulitplier/2) +
					(toAfternoon ? 0.5d : modifierToAfternoon ? 0 : mulitplier/2);
			} else
			{
				planMulitplier = mulitplier;
			}

			var worktime = TimeSpan.FromSeconds(this.WeekRuleWorkTime.TotalSeconds * planMulitplier);

			var lengthTime = CalendarEntries.Where(ce => ce.TimeType == EventTimeTypes.LengthInTimeUnits);

			// Length entries add their duration when they are work time and subtract it otherwise.
			// FixedLength must be set for these entries, otherwise .Value throws.
			var lengthDelta = TimeSpan.FromSeconds(lengthTime.Sum(ce => ce.FixedLength.Value.TotalSeconds * (ce.IsWorkTime ? 1 : -1)));

			var fixedTime = CalendarEntries.Where(ce => ce.TimeType == EventTimeTypes.StartEnd);

			var fixedDelta = TimeSpan.FromSeconds(fixedTime.Sum(ce => {
				var delta = ce.EndTime - ce.StartTime;
				// A missing start or end counts as zero length.
				return delta.GetValueOrDefault().TotalSeconds * (ce.IsWorkTime ? 1 : -1);
			}));

			plan = worktime + lengthDelta + fixedDelta;
			return plan;
		}
		/// <summary>
		/// true, wenn laut Calendar Entries&Planned Arbeitszeiten Arbeit vorgenommen werden sollen
		/// </summary>
		public bool IsPlannedWorkDay
		{
			get { return this.UserDisplayPlannedWorkTime.TotalSeconds > 0; }
		}
		/// <summary>
		/// Die Summe aller Pausenzeit für diesen Tag
		/// </summary>
		public TimeSpan ActualPauseTimeSum
		{
			// Pauses use booking type ID 1. On the current day an open pause is counted up to now.
			get { return TimeTableEntryUtil.AggregateTimeForType(this.TimeStamps, 1, this.Date == DateTimeUtil.GetCurrentTime().Date); }
		}
		/// <summary>
		/// Die Summe aller Arbeitszeit für diesen Tag
		/// </summary>
		public TimeSpan ActualWorkTimeSum
		{
			get
			{
				// The balance is raw work minus pauses. When that is exactly zero, no SetUpTime is
				// added, so an empty day stays at zero.
				var timeSpan = -this.ActualPauseTimeSum + this.RawWorkTime;
				if (timeSpan == TimeSpan.Zero)
				{
					return timeSpan;
				}
				// SetUpTime is added twice here.
				return timeSpan + this.SetUpTime + this.SetUpTime;
			}
		}
		/// <summary>
		/// Die Differenz aus Arbeitszeit und Plan-Arbeitszeit für diesen Tag
		/// </summary>
		public TimeSpan TotalWorkTimeBalance
		{
			get { return this.ActualWorkTimeSum - this.AccountPlannedWorkTime; }
		}
		/// <summary>
		/// Die Summe der tatsächlichen Arbeitszeit für diesen Tag
		/// </summary>
		public TimeSpan RawWorkTime
		{
			// Work bookings use type ID 0; an open interval is extended to now only on the current
			// day.
			get { return TimeTableEntryUtil.AggregateTimeForType(this.TimeStamps, 0, this.Date == DateTimeUtil.GetCurrentTime().Date); }
		}
		/// <summary>
		/// Alle Zeitstempel für diesen dieser Zeiterfassung
		/// </summary>
		[DataMember]
		public List<TimeTableEntry> TimeStamps { get; } = new List<TimeTableEntry>();
		/// <summary>
		/// Die Aufschlagszeit für diesen Tag
		/// </summary>
		[DataMember]
		public TimeSpan SetUpTime { get; set; }
		/// <summary>
		/// Gets the base URI for the hyperlink object without any query
		/// </summary>
		/// <returns></returns>
		public Uri GetBaseUri() {
			// Requires User to be set; the date is written in the round-trip "o" format.
			var subUrl = "object/userday/" + User.ID.SerializeForUrl("g") + "/" + Date.SerializeForUrl("o");
			var uriBuilder = new UriBuilder("aze", "local", -1, subUrl, "");
			return uriBuilder.Uri;
		}
		/// <summary>
		/// Prints debug info for this object (this day).
		/// </summary>
		/// <returns>Debug info</returns>
		public override string ToString() {
			return string.Format("TimeStampCount: {0} Date: {1} CalEntries: {2}", this.TimeStamps.Count, this.Date, this.CalendarEntries.Count);
		}
	}
}
