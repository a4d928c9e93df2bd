/*
 * Applies a per-weekday time window, taken from the NettoZeitVon_/NettoZeitBis_ settings of the
 * user's org unit, to time stamps and to account stats. Each public method acts only when time
 * tracking is on for the employee, the global switch is on and the employee's own flag is on. It
 * then reads the hour pair for the stamp's weekday and places both hours on the date of
 * DateTimeOffset.Now through DateTimeUtil.OnlyChangeTime. A start later than the end is treated as
 * a night shift that crosses midnight. Stamps are then judged against the window: some methods
 * move or drop them, one throws for stamps outside it, one corrects stored stamps and returns an
 * outcome code, and one takes time outside the window off today's stats. All settings reads and
 * stamp changes go through SingletonBusinessFacade, so each result depends on what that facade
 * holds at the moment of the call.
 */
using System;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data.Tools;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Logic.Service;

namespace Evrolor.Zeiterfassung.Logic
{
    /// <summary>
    /// Holds no fields; every call reads its settings again from SingletonBusinessFacade, except
    /// UserStatsKorrektur, which also reads one flag from GlobalCache.
    /// </summary>
    public static class NettoZeitKorrektur
    {
        /// <summary>
        /// Returns the stamp unchanged, null when it lies before the window, or the window end
        /// minus 50 ms when it lies after it and the timetable type is check-in/check-out. The
        /// before-window case also deletes the user's last project start stamp as a side effect.
        /// </summary>
        public static DateTimeOffset? ProjectTimeKorrektur(LoginInfo session, DateTimeOffset? timeStamp)
        {
            // A missing stamp short-circuits before any settings are read, so callers can pass
            // null without triggering facade calls.
            if (!timeStamp.HasValue)
                return null;

			var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(session.LoggedUser.ID);
			// The == true comparison treats any value other than true as switched off.
			bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);

			// This is the same three-part gate as IstNettoZeitAktiv; when it fails, the stamp
			// falls through to the final return unchanged.
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
			{
				// Window hours come from the logged-in user's org unit, not from the employee
				// settings read above.
				var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(session.LoggedUser.OrgUnit.ID);

				// The window is anchored on the date of now, while the weekday used below comes
				// from the stamp, so the comparisons assume the stamp belongs to the current day.
				var now = DateTimeOffset.Now;
				// These defaults are only read after a switch case has set
				// nettoZeitVonBisZeitVerfuegbar, because the method returns at the flag check
				// otherwise, so their values never reach a comparison.
				var temneVon = new TimeSpan();
				var dtVon = DateTimeOffset.Now;
				var temneBis = new TimeSpan();
				var dtBis = DateTimeOffset.Now;
				var nettoZeitVonBisZeitVerfuegbar = false;
				// Each weekday maps to its own pair of settings (MO, DI, MI, DO, FR, SA, SO). If
				// either half of the pair is missing, the flag stays false and the window counts
				// as unset for that day.
				switch (timeStamp.Value.DayOfWeek)
				{
					case DayOfWeek.Monday:
						if (entSettings.NettoZeitVon_MO.HasValue)
						{
							if (entSettings.NettoZeitBis_MO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Tuesday:
						if (entSettings.NettoZeitVon_DI.HasValue)
						{
							if (entSettings.NettoZeitBis_DI.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DI.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Wednesday:
						if (entSettings.NettoZeitVon_MI.HasValue)
						{
							if (entSettings.NettoZeitBis_MI.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MI.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Thursday:
						if (entSettings.NettoZeitVon_DO.HasValue)
						{
							if (entSettings.NettoZeitBis_DO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Friday:
						if (entSettings.NettoZeitVon_FR.HasValue)
						{
							if (entSettings.NettoZeitBis_FR.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_FR.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Saturday:
						if (entSettings.NettoZeitVon_SA.HasValue)
						{
							if (entSettings.NettoZeitBis_SA.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SA.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Sunday:
						if (entSettings.NettoZeitVon_SO.HasValue)
						{
							if (entSettings.NettoZeitBis_SO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
				}

				// With no complete window for the weekday, the stamp passes through untouched and
				// nothing is deleted.
				if (nettoZeitVonBisZeitVerfuegbar == false)
					return timeStamp;

				// A night shift, for example start 22.0 and end 6.0, runs from 22:00 to 06:00 on the
				// next day.
				if (temneVon > temneBis)
				{
					// This must run before the comparisons below; otherwise a stamp of 02:00 in a
					// 22.0 to 6.0 window would be compared against today's 22:00 start and judged
					// too early.
					NachtschichtFenster(timeStamp.Value, ref dtVon, ref dtBis);
				}
				// Example: with the window 8.0 to 17.0, a stamp at 07:30 lies before today's
				// 08:00, so the stamp is discarded and the last project start is removed.
				if (timeStamp < dtVon)
				{
					// The ID is nullable; when no project start exists, nothing is deleted, but
					// the result still becomes null.
					var createdLoginTimeStampId = SingletonBusinessFacade.Instance.GetLastStartProjektStamp(session.LoggedUser.ID);
					if (createdLoginTimeStampId != null)
					{
						var comment = "NettoZeit hat gelöscht";
						var isNetoZeitKorrektur = true;
						// The true passed as isNetoZeitKorrektur marks the deletion as one made by
						// this correction, with NettoZeitKorrekturTyp.Keine as its type.
						SingletonBusinessFacade.Instance.RemoveTimeStamp(session, createdLoginTimeStampId.Value, comment, isNetoZeitKorrektur, NettoZeitKorrekturTyp.Keine, true);
					}
					// The null result tells the caller that the stamp falls outside the window and
					// must not be recorded.
					timeStamp = null;
				}
				else if (timeStamp > dtBis)
				{
					// The type is read from the static SharedDataZE, so the clamp depends on
					// process-wide state. Example: with the end at 17.0, a stamp at 17:20 becomes
					// 16:59:59.950, which passes the strict "> dtBis" test used elsewhere. Under
					// any other timetable type, a late stamp is left as it is.
					if (SharedDataZE.TimeTableTypeID == TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE)
						timeStamp = dtBis.AddMilliseconds(-50);
				}
			}
            // Reached for stamps inside the window, for clamped late stamps, for the null result
            // of an early stamp, and whenever the gate fails.
            return timeStamp;
        }

        /// <summary>
        /// Places today's night-shift window (start later than end, e.g. 22.0 to 6.0) around the
        /// stamp: a stamp before the end belongs to the shift begun the previous evening, so the
        /// start moves back a day; otherwise the end moves to the next day.
        /// </summary>
        private static void NachtschichtFenster(DateTimeOffset stamp, ref DateTimeOffset dtVon, ref DateTimeOffset dtBis)
        {
            // Example with the window 22.0 to 6.0, first placed as today 22:00 and today 06:00: a
            // stamp at 02:00 lies before 06:00, so the start becomes yesterday 22:00. A stamp at
            // 23:00 does not, so the end becomes tomorrow 06:00.
            if (stamp < dtBis)
                dtVon = dtVon.AddDays(-1);
            else
                dtBis = dtBis.AddDays(1);
        }

        /// <summary>
        /// Checks only the three switches and reads no window hours, so it can be true for a
        /// weekday whose window is unset.
        /// </summary>
        public static bool IstNettoZeitAktiv(User user)
        {
			var returnValue = false;
			var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(user.ID);
			// A global flag that is not exactly true disables the feature even when both employee
			// flags are on.
			bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
			{
				returnValue = true;
			}
			return returnValue;
		}

		/// <summary>
		/// True only when the gate passes, the weekday has a start hour, and the stamp lies before
		/// that hour on today's date. The end hour is not needed and not read. There is no
		/// night-shift handling, so with 22.0 to 6.0 a stamp at 02:00 counts as before the window.
		/// </summary>
		public static bool IstTimeStampVorNettoZeit(User user, DateTimeOffset timeStamp)
        {
			var returnValue = false;
            // read settings
            var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(user.ID);
			bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
            {
                // Settings are fetched by the passed user's org unit, so this works for any user
                // and not only the logged-in one.
                var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(user.OrgUnit.ID);

                // A weekday without a start hour leaves returnValue false, the same answer as for
                // a stamp inside the window.
                switch (timeStamp.DayOfWeek)
                {
                    case DayOfWeek.Monday:
                        if (entSettings.NettoZeitVon_MO.HasValue)
                        {
                            // now is read inside each case, which gives the same effect as reading
                            // it once because only one case runs.
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            // The test is strict, so a stamp exactly at the start hour is not
                            // treated as before the window.
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                    case DayOfWeek.Tuesday:
                        if (entSettings.NettoZeitVon_DI.HasValue)
                        {
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                    case DayOfWeek.Wednesday:
                        if (entSettings.NettoZeitVon_MI.HasValue)
                        {
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                    case DayOfWeek.Thursday:
                        if (entSettings.NettoZeitVon_DO.HasValue)
                        {
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                    case DayOfWeek.Friday:
                        if (entSettings.NettoZeitVon_FR.HasValue)
                        {
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                    case DayOfWeek.Saturday:
                        if (entSettings.NettoZeitVon_SA.HasValue)
                        {
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                    case DayOfWeek.Sunday:
                        if (entSettings.NettoZeitVon_SO.HasValue)
                        {
                            var now = DateTimeOffset.Now;
                            var temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
                            var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                            if (timeStamp < dtVon) returnValue = true;
                        }
                        break;
                }
            }
            return returnValue;
        }
        /// <summary>
        /// Builds the same window as GetNettoZeit_VonBis, night-shift shift included, and reports
        /// true only when the stamp is after the window end.
        /// </summary>
        public static bool IstTimeStampNachNettoZeit(User user, DateTimeOffset timeStamp)
        {
			// Stays false unless the gate passes, both hours for the weekday are set, and the
			// stamp lies after the possibly shifted end.
			var returnValue = false;
			
			// read settings
			var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(user.ID);
			bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
			{
				var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(user.OrgUnit.ID);

				// As in ProjectTimeKorrektur, the window sits on today's date, and the default
				// values are only used once the flag is true.
				var now = DateTimeOffset.Now;
				var temneVon = new TimeSpan();
				var dtVon = DateTimeOffset.Now; 
				var temneBis = new TimeSpan();
				var dtBis = DateTimeOffset.Now;
				var nettoZeitVonBisZeitVerfuegbar = false;
				switch (timeStamp.DayOfWeek)
				{
					case DayOfWeek.Monday:
						if (entSettings.NettoZeitVon_MO.HasValue)
						{
							if (entSettings.NettoZeitBis_MO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Tuesday:
						if (entSettings.NettoZeitVon_DI.HasValue)
						{
							if (entSettings.NettoZeitBis_DI.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DI.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Wednesday:
						if (entSettings.NettoZeitVon_MI.HasValue)
						{
							if (entSettings.NettoZeitBis_MI.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MI.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break; ;
					case DayOfWeek.Thursday:
						if (entSettings.NettoZeitVon_DO.HasValue)
						{
							if (entSettings.NettoZeitBis_DO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Friday:
						if (entSettings.NettoZeitVon_FR.HasValue)
						{
							if (entSettings.NettoZeitBis_FR.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_FR.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Saturday:
						if (entSettings.NettoZeitVon_SA.HasValue)
						{
							if (entSettings.NettoZeitBis_SA.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SA.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Sunday:
						if (entSettings.NettoZeitVon_SO.HasValue)
						{
							if (entSettings.NettoZeitBis_SO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
				}

				if (nettoZeitVonBisZeitVerfuegbar)
				{
					// This always moves the end forward and never moves the start back, unlike
					// NachtschichtFenster. With 22.0 to 6.0 at 23:00, the end becomes tomorrow
					// 06:00, so the result is false.
					if (temneVon > temneBis)
					{
						dtBis = dtBis.AddDays(1);
					}
					// The test is strict, so a stamp exactly at the end hour is not treated as
					// after the window.
					if (timeStamp > dtBis)
						returnValue = true;
				}
			}
			return returnValue;
        }

		/// <summary>
		/// Returns the window for the stamp's weekday as a pair (Key = start, Value = end) with
		/// dates taken from now, or a pair of two nulls when the gate fails or either hour for that
		/// day is missing.
		/// </summary>
		public static KeyValuePair<DateTimeOffset? , DateTimeOffset? >  GetNettoZeit_VonBis(User user, DateTimeOffset timeStamp)
		{
			// Callers can test Key.HasValue to tell an unset window from a real one, because both
			// halves are set together or not at all.
			var returnValue = new KeyValuePair<DateTimeOffset?, DateTimeOffset?> (null,null);
			
			// read settings
			var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(user.ID);
			bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
			{
				var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(user.OrgUnit.ID);

				var now = DateTimeOffset.Now;
				var temneVon = new TimeSpan();
				var dtVon = DateTimeOffset.Now;
				var temneBis = new TimeSpan();
				var dtBis = DateTimeOffset.Now;
				var nettoZeitVonBisZeitVerfuegbar = false;
				switch (timeStamp.DayOfWeek)
				{
					case DayOfWeek.Monday:
						if (entSettings.NettoZeitVon_MO.HasValue)
						{
							if (entSettings.NettoZeitBis_MO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Tuesday:
						if (entSettings.NettoZeitVon_DI.HasValue)
						{
							if (entSettings.NettoZeitBis_DI.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DI.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Wednesday:
						if (entSettings.NettoZeitVon_MI.HasValue)
						{
							if (entSettings.NettoZeitBis_MI.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MI.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break; ;
					case DayOfWeek.Thursday:
						if (entSettings.NettoZeitVon_DO.HasValue)
						{
							if (entSettings.NettoZeitBis_DO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Friday:
						if (entSettings.NettoZeitVon_FR.HasValue)
						{
							if (entSettings.NettoZeitBis_FR.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_FR.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Saturday:
						if (entSettings.NettoZeitVon_SA.HasValue)
						{
							if (entSettings.NettoZeitBis_SA.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SA.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
					case DayOfWeek.Sunday:
						if (entSettings.NettoZeitVon_SO.HasValue)
						{
							if (entSettings.NettoZeitBis_SO.HasValue)
							{
								temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
								dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
								temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SO.Value);
								dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
								nettoZeitVonBisZeitVerfuegbar = true;
							}
						}
						break;
				}

				if (nettoZeitVonBisZeitVerfuegbar)
				{
					// A night window keeps today's start and moves the end to the next day.
					// Example: 22.0 to 6.0 yields today 22:00 and tomorrow 06:00, never yesterday
					// 22:00 to today 06:00.
					if (temneVon > temneBis)
					{
						dtBis = dtBis.AddDays(1);
					}
					// Both values are non-null here, because this line is only reached once the
					// flag is set.
					returnValue = new KeyValuePair<DateTimeOffset?, DateTimeOffset?>(dtVon , dtBis);
				}
			}
			return returnValue;
		}

        /// <summary>
        /// Moves a request that lies before the window start to just after that start and reports
        /// VonKorrektur; it returns Keine in every other case. The timeStamp argument only chooses
        /// the weekday, while request.TimeStamp is the value compared and changed. The ref
        /// parameter lets the changed stamp and comment reach the caller.
        /// </summary>
        public static NettoZeitKorrekturTyp VonNetoZeitKorrektur(LoginInfo session, DateTimeOffset timeStamp, 
            ref TimeTableEntryRequest request)
        {
            var korrekturTyp = NettoZeitKorrekturTyp.Keine;
			
			// read settings
			var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(session.LoggedUser.ID);
			bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
			{
				var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(session.LoggedUser.OrgUnit.ID);

				var now = DateTimeOffset.Now;
				var temneVon = new TimeSpan();
				// Only the start hour is needed here, so a weekday with a start but no end still
				// enables the correction, unlike the methods that require both.
				var nettoZeitVonBisZeitVerfuegbar = false;
				switch (timeStamp.DayOfWeek)
				{
					case DayOfWeek.Monday:
						if (entSettings.NettoZeitVon_MO.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break;
					case DayOfWeek.Tuesday:
						if (entSettings.NettoZeitVon_DI.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break;
					case DayOfWeek.Wednesday:
						if (entSettings.NettoZeitVon_MI.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break; ;
					case DayOfWeek.Thursday:
						if (entSettings.NettoZeitVon_DO.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break;
					case DayOfWeek.Friday:
						if (entSettings.NettoZeitVon_FR.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break;
					case DayOfWeek.Saturday:
						if (entSettings.NettoZeitVon_SA.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break;
					case DayOfWeek.Sunday:
						if (entSettings.NettoZeitVon_SO.HasValue)
						{
							temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
							nettoZeitVonBisZeitVerfuegbar = true;
						}
						break;
				}
				if (nettoZeitVonBisZeitVerfuegbar)
				{
					// The start is placed on today's date; there is no night-shift handling
					// because the end hour is never read.
					var dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);

					// Example: with a start at 7.0, a request at 06:40 is moved to 07:00:00.050
					// and returns VonKorrektur. A request at 07:00 exactly is left alone.
					if (request.TimeStamp < dtVon)
					{
						// The extra 50 ms puts the stamp strictly after the start, so the "<
						// dtVon" checks in this class no longer treat it as early.
						request.TimeStamp = dtVon.AddMilliseconds(50);
						// Overwrites any comment the caller put on the request.
						request.Comment = "Nettozeit-Korrektur";
						korrekturTyp = NettoZeitKorrekturTyp.VonKorrektur;
					}

				}
			}

			// Keine also comes back when the gate fails or the weekday has no start hour, so the
			// caller cannot tell these cases apart from a stamp that was already in time.
			return korrekturTyp;
        }


        /// <summary>
        /// Validates a stamp against the window only while the user is at work. It throws
        /// TimeTrackingStateException for a stamp outside the window and otherwise returns whether
        /// the window is a night shift. It returns false when not at work, when the gate fails,
        /// when the window is unset, or when a day window contains the stamp.
        /// </summary>
        public static bool CheckStamp_VonOderBisNettoZeit(LoginInfo session, UserStatus status, TimeTableEntryRequest stamp)
        {
            var returnValue = false;
            
            // When the user is not at work, no settings are read and the stamp is accepted without
            // checks.
            if (status.AtWork)
            {
                // read settings
				var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(session.LoggedUser.ID);
				bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
				if (mitarbeiterEinstellungen.ZeiterfassungAktiv && nettoZeitVerwalten && mitarbeiterEinstellungen.NettoZeitAktiv)
                {
                    var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(session.LoggedUser.OrgUnit.ID);

                    var now = DateTimeOffset.Now;
                    var temneVon = new TimeSpan();
                    var dtVon = DateTimeOffset.Now;
                    var temneBis = new TimeSpan();
                    var dtBis = DateTimeOffset.Now;
                    var nettoZeitVonBisZeitVerfuegbar = false;
                    switch (stamp.TimeStamp.DayOfWeek)
                    {
                        case DayOfWeek.Monday:
                            if (entSettings.NettoZeitVon_MO.HasValue)
                            {
                                if (entSettings.NettoZeitBis_MO.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MO.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Tuesday:
                            if (entSettings.NettoZeitVon_DI.HasValue)
                            {
                                if (entSettings.NettoZeitBis_DI.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DI.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Wednesday:
                            if (entSettings.NettoZeitVon_MI.HasValue)
                            {
                                if (entSettings.NettoZeitBis_MI.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MI.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break; ;
                        case DayOfWeek.Thursday:
                            if (entSettings.NettoZeitVon_DO.HasValue)
                            {
                                if (entSettings.NettoZeitBis_DO.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DO.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Friday:
                            if (entSettings.NettoZeitVon_FR.HasValue)
                            {
                                if (entSettings.NettoZeitBis_FR.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_FR.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Saturday:
                            if (entSettings.NettoZeitVon_SA.HasValue)
                            {
                                if (entSettings.NettoZeitBis_SA.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SA.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Sunday:
                            if (entSettings.NettoZeitVon_SO.HasValue)
                            {
                                if (entSettings.NettoZeitBis_SO.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SO.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                    }

                    if (nettoZeitVonBisZeitVerfuegbar)
                    {
                        // Special case für nachtschichten
                        if (temneVon > temneBis)
                        {
                            // The window is shifted around the stamp first, so the range checks
                            // below compare against the shift the stamp belongs to.
                            NachtschichtFenster(stamp.TimeStamp, ref dtVon, ref dtBis);

                            // True is set before the range checks, so a night-shift stamp outside
                            // its window still leaves by the exception below and not with true.
                            returnValue = true;
                        }
                        // Example with 22.0 to 6.0: a stamp at 21:00 is not before 06:00, so the
                        // end moves to tomorrow. 21:00 is then before 22:00 and the stamp is
                        // rejected.
                        if (stamp.TimeStamp < dtVon)
                        {
                            // The message is built from the shifted window, so it shows the bounds
                            // the stamp was actually checked against.
                            var message = DataLocalizer.Instance.LocalizeNettoZeitMessage(dtVon, dtBis);
                            AppLogManager.Error(message);
                            // The error is logged before the throw, so each rejection is recorded
                            // even if the caller catches the exception.
                            throw new TimeTrackingStateException(message);
                        }
                        // The test is strict, so a stamp exactly at dtBis passes; this matches the
                        // 50 ms clamp in ProjectTimeKorrektur, which keeps stamps strictly below
                        // the end.
                        if (stamp.TimeStamp > dtBis)
                        {
                            var message = DataLocalizer.Instance.LocalizeNettoZeitMessage(dtVon, dtBis);
                            AppLogManager.Error(message);
                            throw new TimeTrackingStateException(message);
                        }
                    }
                }
            }
            // False only means that the stamp passed or was not checked; rejections always arrive
            // as exceptions.
            return returnValue;
        }

        /// <summary>
        /// Adjusts today's work time and the running balance so that time outside the window is not
        /// counted, using the current moment as the stamp. The ref parameter lets the changed stats
        /// reach the caller. Nothing changes when today's time is zero, when the feature is off, or
        /// when the current day is not counted in the balance.
        /// </summary>
        public static void UserStatsKorrektur(User user, ref UserAccountStats stats)
        {
            // One clock reading is used for every later check and for the duration arithmetic, so
            // all of them refer to the same instant.
            var timeStamp = DateTimeOffset.Now;

            // The order matters for cost only: a zero work time returns before any settings are
            // read.
            if (stats.TodayActualWorkTime != TimeSpan.Zero
                && IstNettoZeitAktiv(user)
                && GlobalCache.Instance.GlobaleEinstellungen.AktTagImSaldoBeruecksichtigen)
            {
                // Before the window, everything worked today is dropped. Example: 3h of today's
                // time recorded before the window opens takes 3h off the balance and sets today to
                // zero.
                if (IstTimeStampVorNettoZeit(user, timeStamp))
                {
                    stats.AccumulatedWorkTimeBalance -= stats.TodayActualWorkTime;
                    stats.TodayActualWorkTime = TimeSpan.Zero;
                }
                else
                {
                    // The hours read below rely on this call having returned true, which requires
                    // both hours for this weekday to be set.
                    if (IstTimeStampNachNettoZeit(user, timeStamp))
                    {
                        // Settings are read again here, separate from the read inside
                        // IstTimeStampNachNettoZeit.
                        var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(user.OrgUnit.ID);
                        var fromTime = new TimeSpan();
                        var toTime = new TimeSpan();

                        // The switch picks the same weekday's pair as IstTimeStampNachNettoZeit,
                        // because both use the same timeStamp.
                        switch (timeStamp.DayOfWeek)
                        {
                            case DayOfWeek.Monday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MO.Value);
                                break;
                            case DayOfWeek.Tuesday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DI.Value);
                                break;
                            case DayOfWeek.Wednesday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MI.Value);
                                break;
                            case DayOfWeek.Thursday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DO.Value);
                                break;
                            case DayOfWeek.Friday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_FR.Value);
                                break;
                            case DayOfWeek.Saturday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SA.Value);
                                break;
                            case DayOfWeek.Sunday:
                                fromTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
                                toTime = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SO.Value);
                                break;
                        }

                        // Here the window end is placed on the date of timeStamp and not on a new
                        // call to now. The two are the same instant in this method.
                        var toTimeStamp = DateTimeUtil.OnlyChangeTime(timeStamp, toTime);
                        // A night window pushes the end to the next day, the same way
                        // IstTimeStampNachNettoZeit does.
                        if (fromTime > toTime) { toTimeStamp = toTimeStamp.AddDays(1); }

                        // The user's last check decides how much of the time past the window end
                        // is removed.
                        var lastTimeStamp = SingletonBusinessFacade.Instance.GetLastCheckOfUser(user);
                        if( lastTimeStamp == null)
                        {
                            // Without any check on record, today's time is set to zero but the
                            // balance is left alone.
                            stats.TodayActualWorkTime = TimeSpan.Zero;
                        }
                        // Only a running check-in counts on after the window end; after a
                        // check-out nothing is removed.
                        else if (lastTimeStamp.IsStart)
                        {
                            // The check-in began before the window end, so only the part after the
                            // end is removed. Example: end at 17:00, check-in at 09:00, now 18:00,
                            // so 1h comes off both the balance and today's time.
                            if (lastTimeStamp.TimeStamp < toTimeStamp)
                            {
                                var projectTime = timeStamp - toTimeStamp;
                                stats.AccumulatedWorkTimeBalance -= projectTime;
                                stats.TodayActualWorkTime -= projectTime;
                            }
                            else
                            {
                                // The check-in itself came after the window end, so the whole
                                // running interval is removed from the balance. Example: check-in
                                // at 17:30 and now 18:00 takes 30 min off, and today's time is
                                // zeroed instead of reduced.
                                var costTime = timeStamp - lastTimeStamp.TimeStamp;
                                stats.AccumulatedWorkTimeBalance -= costTime;
                                stats.TodayActualWorkTime = TimeSpan.Zero;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Corrects a stored stamp, identified by createdID, against the window of its weekday and
        /// returns an outcome code. VonKorrektur moves a start stamp to the window start, or to the
        /// end if the stamp lies after the end. BisKorrektur moves a late stamp to the window end
        /// or deletes stamps. Ok is also returned when the global switch or the employee flags are
        /// off, when the window is unset, or when actionTyp is neither of the two.
        /// </summary>
        public static EnumCalculateToNettoZeit IsCalculateToNettoZeit(LoginInfo session, NettoZeitKorrekturTyp actionTyp, long? createdID)
        {
            var returnValue = EnumCalculateToNettoZeit.Ok;

            // Every exception inside, including a missing stamp for the ID and any failing facade
            // call, ends as Error. Deletions done before the failure are not rolled back here.
            try
            {
                var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(session.LoggedUser.ID);
                bool nettoZeitVerwalten = (SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen().IstNettoZeitGlobalAktiviert == true);
                // The global switch is checked before the employee flags, so with the switch off
                // the method returns Ok even if createdID is null.
                if (nettoZeitVerwalten == false)
                    return returnValue;

                if (mitarbeiterEinstellungen.ZeiterfassungAktiv && mitarbeiterEinstellungen.NettoZeitAktiv)
                {                    
                    var entSettings = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen(session.LoggedUser.OrgUnit.ID);

                    var now = DateTimeOffset.Now;
                    var temneVon = new TimeSpan();
                    var dtVon = DateTimeOffset.Now;
                    var temneBis = new TimeSpan();
                    var dtBis = DateTimeOffset.Now;

                    TimeTableEntry locStamp = null;
                    
                    var nettoZeitVonBisZeitVerfuegbar = false;

                    // A missing ID returns NoHasValue only when the switches are on. The lookup
                    // result is not null-checked, so an unknown ID reaches the catch through the
                    // DayOfWeek access.
                    if (createdID.HasValue)
                        locStamp = SingletonBusinessFacade.Instance.GetTimeStampByID(createdID.Value);
                    else
                        return EnumCalculateToNettoZeit.NoHasValue;

                    // The weekday comes from the stored stamp, while the window date still comes
                    // from now.
                    switch (locStamp.TimeStamp.DayOfWeek)
                    {
                        case DayOfWeek.Monday:
                            if (entSettings.NettoZeitVon_MO.HasValue)
                            {
                                if (entSettings.NettoZeitBis_MO.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MO.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MO.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Tuesday:
                            if (entSettings.NettoZeitVon_DI.HasValue)
                            {
                                if (entSettings.NettoZeitBis_DI.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DI.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DI.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Wednesday:
                            if (entSettings.NettoZeitVon_MI.HasValue)
                            {
                                if (entSettings.NettoZeitBis_MI.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_MI.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_MI.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Thursday:
                            if (entSettings.NettoZeitVon_DO.HasValue)
                            {
                                if (entSettings.NettoZeitBis_DO.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_DO.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_DO.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Friday:
                            if (entSettings.NettoZeitVon_FR.HasValue)
                            {
                                if (entSettings.NettoZeitBis_FR.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_FR.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_FR.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Saturday:
                            if (entSettings.NettoZeitVon_SA.HasValue)
                            {
                                if (entSettings.NettoZeitBis_SA.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SA.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SA.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                        case DayOfWeek.Sunday:
                            if (entSettings.NettoZeitVon_SO.HasValue)
                            {
                                if (entSettings.NettoZeitBis_SO.HasValue)
                                {
                                    temneVon = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitVon_SO.Value);
                                    dtVon = DateTimeUtil.OnlyChangeTime(now, temneVon);
                                    temneBis = TimeSpanUtil.FromDoubleHours(entSettings.NettoZeitBis_SO.Value);
                                    dtBis = DateTimeUtil.OnlyChangeTime(now, temneBis);
                                    nettoZeitVonBisZeitVerfuegbar = true;
                                }
                            }
                            break;
                    }

                    // Without a complete window for the stored stamp's weekday, nothing is changed
                    // and Ok is returned.
                    if (nettoZeitVonBisZeitVerfuegbar)
                    {
                        if (actionTyp == NettoZeitKorrekturTyp.VonKorrektur)
                        {
                            // Only a start (check-in) stamp may receive a start correction.
                            if( locStamp.IsStart == false)
                                return EnumCalculateToNettoZeit.NoIsStart;

                            // This compares DBTimeStamp, not TimeStamp as the other branches do.
                            // Example: window 8.0 to 17.0 with a stored value at 18:00 gives a
                            // target of 17:00 instead of 08:00.
                            if (dtBis < locStamp.DBTimeStamp)
                            {
                                dtVon = dtBis;
                            }
                            // The target is passed without the 50 ms offset that
                            // VonNetoZeitKorrektur adds. There is no night-shift handling in this
                            // branch.
                            SingletonBusinessFacade.Instance.TimeStampNettoZeitKorrektur(session, locStamp, dtVon, actionTyp);
                        }
                        else if (actionTyp == NettoZeitKorrekturTyp.BisKorrektur)
                        {
                            // A night shift runs from the start to the end on the next day.
                            if (temneVon > temneBis)
                            {
                                // The shift must happen before the comparisons, so a 02:00 stamp
                                // in a 22.0 to 6.0 window is measured against yesterday's 22:00.
                                NachtschichtFenster(locStamp.TimeStamp, ref dtVon, ref dtBis);
                            }
                            // A stamp after the end is clipped back to the end or deleted,
                            // depending on where the matching check-in lies.
                            if (locStamp.TimeStamp > dtBis)
                            {
                                // letzten Einstempel suchen
                                var lastCheckIn = SingletonBusinessFacade.Instance.GetLastCheckInStamp(session.LoggedUser.ID);
                                // If no check-in is found, nothing is changed and Ok is returned.
                                if (lastCheckIn.HasValue)
                                {
                                    var lastCheckInStamp = SingletonBusinessFacade.Instance.GetTimeStampByID(lastCheckIn.Value);
                                    // Example with the window 8.0 to 17.0 and a stamp at 18:00: a
                                    // check-in at 09:00 lies before 17:00, so the stamp moves to
                                    // 17:00. A check-in at 17:30 lies wholly after the window, so
                                    // both stamps are removed.
                                    if (lastCheckInStamp.TimeStamp < dtBis)
                                    {
                                        SingletonBusinessFacade.Instance.TimeStampNettoZeitKorrektur(session, locStamp, dtBis, actionTyp);
                                    }
                                    else
                                    {
                                        var comment = "NettoZeit hat gelöscht";
                                        var isNetoZeitKorrektur = true;
                                        // The stamp under correction is removed before its
                                        // check-in, using the same comment and marker for both.
                                        SingletonBusinessFacade.Instance.RemoveTimeStamp(session, locStamp.ID, comment, isNetoZeitKorrektur, NettoZeitKorrekturTyp.Keine, true);
                                        SingletonBusinessFacade.Instance.RemoveTimeStamp(session, lastCheckInStamp.ID, comment, isNetoZeitKorrektur, NettoZeitKorrekturTyp.Keine, true);
                                    }
                                }
                            }
                            else if (locStamp.TimeStamp <= dtVon)
                            {
                                // The last check-in is looked up before the stamp under correction
                                // is removed. A stamp at or before the start means the whole
                                // interval lies before the window, so both stamps are dropped.
                                var lastCheckInID = SingletonBusinessFacade.Instance.GetLastCheckInStamp(session.LoggedUser.ID);
                                var comment = "NettoZeit wurde gelöscht";
                                var isNetoZeitKorrektur = true;
                                SingletonBusinessFacade.Instance.RemoveTimeStamp(session, locStamp.ID, comment, isNetoZeitKorrektur, NettoZeitKorrekturTyp.Keine, true);
                                if (lastCheckInID != null)
                                {
                                    // The check-in is removed only if one was found; the stamp
                                    // itself is removed in any case.
                                    SingletonBusinessFacade.Instance.RemoveTimeStamp(session, lastCheckInID.Value, comment, isNetoZeitKorrektur, NettoZeitKorrekturTyp.Keine, true);
                                }
                            }
                            else if( locStamp.TimeStamp > dtVon )
                            {
                                // This branch is reached for any stamp strictly inside the window,
                                // because the previous branch already took every stamp at or
                                // before the start.
                                returnValue = EnumCalculateToNettoZeit.NettoVonToSmall;
                            }
                              
                        }
                    }
                }
            }
            catch
            {
                // A caller sees Error and no exception, so the cause is not passed on from here.
                returnValue = EnumCalculateToNettoZeit.Error;
            }
            

            // This is the single exit for results set inside the try; the early returns inside it
            // bypass this line.
            return returnValue;
        }
    }
}
