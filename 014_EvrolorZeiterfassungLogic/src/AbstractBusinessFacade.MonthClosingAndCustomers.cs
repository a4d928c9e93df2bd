/*
 * Serves as the business facade's entry point for month closing, overtime accounts, daily time
 * data, calendar-entry collision warnings, customers, projects and global parameters, mostly by
 * forwarding to service objects such as MitarbeiterService, UeberstundenService,
 * MonatsberichtService, ProjektService and KundenService. A few methods add their own logic.
 * ErmittleTagesdaten fills missing inputs and loads the day's calendar entries before delegating.
 * IsUMUebertragSpeicherbar and IsMonatFreigebbar check the global, then the per-employee
 * time-recording settings before asking about edit rights. CheckCalenderEntryPrio finds
 * overlapping entries of the same user and posts warnings through CreateEvaluateWarningLevel.
 * Shared state is read from the singletons SingletoneUM4.Instance.am and GlobalCache.Instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.AbsenceManagement;
using EvroLor.UserManagement;
using User = EvroLor.UserManagement.User;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Common.Core.Zeiterfassung;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Data.Auswertungen;
using Evrolor.Zeiterfassung.Data.WawiSync;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Logic.Service;

namespace Evrolor.Zeiterfassung.Logic
{
	public abstract partial class AbstractBusinessFacade : IBusinessFacade
	{
		/// <summary>
		/// Builds the inputs for MitarbeiterService.ErmittleTagesdaten and returns its DTO.
		/// Nullable totals become locals passed by ref, so any changes the service makes to them
		/// stay inside this method and never reach the caller.
		/// </summary>
		public AuswertungMonatsberichtTagDto ErmittleTagesdaten(Mitarbeiter mitarbeiter,
		                                                        DateTime tag,
		                                                        TimeSpan? wochenarbeitszeit, TimeSpan? sollWochenarbeitszeit,
		                                                        double? Feiertage, double? AutomPausenzeit,
		                                                        TimeSpan? sollMonatsarbeitszeit ,
		                                                        TimeSpan? monatsarbeitszeit, TimeSpan? monatsPauseZeit,
		                                                        TimeSpan? ruestzeit , List<CalendarDate> um4maFeiertage = null,
		                                                        AbsenceUser um4ma = null,
		                                                        bool isBericht = false, ulong ohneCalendarEntry = 0UL)
		{
			var einstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiter.ID, false);
			// If either the absence user or the holiday list is missing, both are reloaded, so a
			// passed-in um4ma is replaced when only the holidays are null. Callers that pass both
			// skip these two lookups.
			if (um4ma == null || um4maFeiertage == null)
			{
				um4ma = MitarbeiterService.GetUser(mitarbeiter.ID);
				um4maFeiertage =
				SingletoneUM4.Instance.am.GetHolidayListOfUser(um4ma);
			}
			TimeSpan rustzeitTimeSpan = new TimeSpan();
			// A missing setup time is read from the employee as whole minutes, e.g. 15 becomes
			// 00:15:00; a given value is used unchanged.
			if (!ruestzeit.HasValue)
			{
				var rustzeit = MitarbeiterService.GetRuestzeitDesMitarbeiters(mitarbeiter.ID);
				rustzeitTimeSpan = new TimeSpan(0, rustzeit, 0);
			}
			else
				rustzeitTimeSpan = ruestzeit.Value;

			// Missing totals default to zero durations or 0, so the service always receives
			// concrete values.
			if (!wochenarbeitszeit.HasValue)
				wochenarbeitszeit=new TimeSpan();
			if (!sollWochenarbeitszeit.HasValue)
				sollWochenarbeitszeit = new TimeSpan();
			if (!Feiertage.HasValue)
				Feiertage = 0;
			if (!AutomPausenzeit.HasValue)
				AutomPausenzeit = 0;
			if (!sollMonatsarbeitszeit.HasValue)
				sollMonatsarbeitszeit = new TimeSpan();
			if (!monatsarbeitszeit.HasValue)
				monatsarbeitszeit = new TimeSpan();
			if (!monatsPauseZeit.HasValue)
				monatsPauseZeit = new TimeSpan();

			// The cutoff is the last millisecond of yesterday by the local clock, independent of
			// tag; e.g. running on the 10th at 08:00 gives the 9th at 23:59:59.999.
			var tag24h = DateTime.Now.AddDays(-1);
			var tagEnde24H = new DateTime(tag24h.Year, tag24h.Month, tag24h.Day, 23, 59, 59, 999);

			// Nullable Typen in normale Typen umwandeln
			var sollWochenarbeitszeitOhneNull = sollWochenarbeitszeit.Value;
			var wochenarbeitszeitOhneNull = wochenarbeitszeit.Value;

			var feierTageOhneNull = Feiertage.Value;
			var automPausenzeitOhneNull = AutomPausenzeit.Value;

			var sollMonatsarbeitszeitOhneNull = sollMonatsarbeitszeit.Value;
			var monatsarbeitszeitOhneNull = monatsarbeitszeit.Value;
			var monatsPausenzeitOhneNull = monatsPauseZeit.Value;

			// Zeiterfassung des Tages abfragen

			ZuschlagWerte zuschlagsWerte =
				null;

			// hatFehler is passed by value and stays false here. zeiterfassungZeitstempel and
			// zuschlagsWerte start null and are handed over by ref for the service to fill.
			bool hatFehler = false;
			List<ZeiterfassungZeitstempel> zeiterfassungZeitstempel =
				null;

			// Midnight of tag is used as both start and end of the calendar query, so only entries
			// touching that one day are loaded.
			DateTime limit = new DateTime(tag.Year, tag.Month, tag.Day, 0, 0, 0, 0);
			// The absence user is wrapped in a one-element list for the multi-user query;
			// ohneCalendarEntry is handed to CalendarEntrysTagesDaten unchanged.
			CalendarEntrysTagesDaten cated = new CalendarEntrysTagesDaten(SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(new List<EvroLor.Utils.AbsenceUser>() { um4ma }, limit, limit, true, true, true, false), ohneCalendarEntry);
			return MitarbeiterService.ErmittleTagesdaten(mitarbeiter, um4ma, tag,
			                                             ref zeiterfassungZeitstempel,
			                                             ref wochenarbeitszeitOhneNull, ref sollWochenarbeitszeitOhneNull,
			                                             ref feierTageOhneNull, ref automPausenzeitOhneNull,
			                                        
			                                             ref sollMonatsarbeitszeitOhneNull,
			                                             ref monatsarbeitszeitOhneNull, ref monatsPausenzeitOhneNull,
			                                             ref zuschlagsWerte,

			                                        
			                                             hatFehler,
			                                             rustzeitTimeSpan, um4maFeiertage,
			                                        einstellungen, tagEnde24H, cated, isBericht);
		}

		/// <summary>
		/// This method and the following overtime methods add no logic of their own. Note that the
		/// two account methods take a long id while the others take ulong.
		/// </summary>
		public List<UberstundenEintragArt> GetUeberstundenEntnahmeArten()
		{
			return UeberstundenService.GetUeberstundenEntnahmeArten();
		}

		public bool NeedRecalculation(ulong mitarbeiterId, DateTime monat)
		{
			return UeberstundenService.NeedRecalculation(mitarbeiterId, monat);
		}

		public decimal GetKontostandUeberstundenStandardkonto(long mitarbeiterId, DateTime monat)
		{
			return UeberstundenService.GetKontostandUeberstundenStandardkonto(mitarbeiterId, monat);
		}

		public DateTime? GetAbschlussdatumUeberstundenStandardkonto(long mitarbeiterid, DateTime monat)
		{
			return UeberstundenService.GetAbschlussdatumUeberstundenStandardkonto(mitarbeiterid, monat);
		}


		public DateTime GetErsteNichtAbgeschlossenenMonat(ulong mitarbeiterId)
		{
			return UeberstundenService.GetErsteNichtAbgeschlossenenMonat(mitarbeiterId);
		}

		public DateTime? GetLetztenAbgeschlossenenMonat(Mitarbeiter user)
		{
			return UeberstundenService.GetLetztenAbgeschlossenenMonat(user);
		}

		/// <summary>
		/// Returns true when any cached authorisation has an ID equal to recht under ordinal,
		/// case-sensitive string equality. An empty cache gives false.
		/// </summary>
		public bool Hat_ZE_Recht(string recht)
		{
			if (GlobalCache.Instance.ZEUserAuthorisation.Any(a => a.ID == recht))
			{
				return true;
			}
			return false;
		}

		public void SetKontostandUeberstunden(ulong mitarbeiterId, DateTime monat, double newStand, string kommentar)
		{
			UeberstundenService.SetKontostandUeberstunden(mitarbeiterId, monat, newStand, kommentar);
		}

		/// <summary>
		/// Erfolgreich starts false and is set only at the last step, from the edit-right check. If
		/// no global settings can be found, the status comes back unsuccessful with Fehler left at
		/// its default.
		/// </summary>
		public UebertragSpeicherbarStatus IsUMUebertragSpeicherbar(ulong mitarbeiterid, GlobaleEinstellungen ge = null)
		{
			UebertragSpeicherbarStatus Status = new UebertragSpeicherbarStatus();
			Status.Erfolgreich = false;
			if (ge == null)
			{
				ge = ErmittleGlobaleEinstellungen();
			}
			if (ge != null)
			{
				// Global and per-employee deactivation, and a missing activation date, all report
				// the same ZEGlobalDeaktiv error.
				if (ge.ZeiterfassungAktiv == false)
					Status.Fehler = UebertragSpeicherbarStatusFehler.ZEGlobalDeaktiv;
				else if (ge.ZeiterfassungAktivSeit.HasValue == false)
					Status.Fehler = UebertragSpeicherbarStatusFehler.ZEGlobalDeaktiv;
				else
				{
					MitarbeiterEinstellungen meinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiterid, false);
					if (meinstellungen.ZeiterfassungAktiv == false)
						Status.Fehler = UebertragSpeicherbarStatusFehler.ZEGlobalDeaktiv;
					else if (meinstellungen.ZeiterfassungAktivSeit.HasValue == false)
						Status.Fehler = UebertragSpeicherbarStatusFehler.ZEGlobalDeaktiv;
					else
					{

						// The employee is loaded through UM4Manager to read EntryDate.
						User um4ma = UM4Manager.GetUser(mitarbeiterid, false, false, true, false, false, 1);
						DateTime vondate = um4ma.EntryDate;

						// The DateTime is turned into a DateTimeOffset and compared with the
						// activation date. An employee whose entry date is later than the
						// activation date gets MitarbeiterBeginntErstNachZRGestartet instead of
						// being checked for edit rights.
						if (new DateTimeOffset(vondate) > meinstellungen.ZeiterfassungAktivSeit.Value)
							Status.Fehler = UebertragSpeicherbarStatusFehler.MitarbeiterBeginntErstNachZRGestartet;
						else
						{
							// Only here can the status become successful: the logged-in user must
							// be allowed to edit this employee's timestamps.
							bool isSpeicherbar = LoggedUserMayEditTimeStampsOfUser((long)mitarbeiterid);
							Status.Erfolgreich = isSpeicherbar;
							if (!isSpeicherbar)
								Status.Fehler = UebertragSpeicherbarStatusFehler.AngemeldeterMitarbeiterDarfNichtUberstundenSpeichern;
						}
					}
				}
			}

			return Status;
		}

		public bool IsMonatAbgeschlossen(ulong mitarbeiterId, DateTime monat)
		{
			return UeberstundenService.IsMonatAbgeschlossen(mitarbeiterId, monat);
		}

		/// <summary>
		/// Only the single following month is checked; e.g. for January only February is asked.
		/// AddMonths clamps the day, so the 31st becomes the last day of a shorter month.
		/// </summary>
		public bool IsMindEinFolgemonatAbgeschlossen(ulong mitarbeiterId, DateTime monat)
		{
			return UeberstundenService.IsMonatAbgeschlossen(mitarbeiterId, monat.AddMonths(1));
		}

		public List<ZeiterfassungZeitstempel> getZeitstempelFuerMitarbeiterUndTag(ulong mitarbeiterId, DateTime tag,
		                                                                          List<ZeiterfassungZeitstempel> lastTagStempel,
		                                                                          bool isWholeMonth = false,
																				  bool withAutoPausen = true)
		{
			return MonatsberichtService.getZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, tag, lastTagStempel, isWholeMonth,
																			withAutoPausen);
		}
		public List<ZeiterfassungZeitstempel> getZeitstempelFuerNurTag(ulong mitarbeiterId, DateTimeOffset anfangDesTages, DateTimeOffset endeDesTages)
		{
			return MonatsberichtService.getZeitstempelFuerNurTag(mitarbeiterId, anfangDesTages, endeDesTages);
		}
		/// <summary>
		/// UeberstundenService decides first; only if it says yes are critical day errors counted,
		/// and any count above zero blocks closing. Both calls may write into AbschliessbarInfo,
		/// and the second is skipped by short-circuit when the first fails.
		/// </summary>
		public bool IsMonatAbschliessbar(ulong mitarbeiterid, DateTime monat, ref MonatAbschliessbarInfo AbschliessbarInfo, GlobaleEinstellungen ge = null)
		{
			bool isabschliessbar = false;
			Mitarbeiter ma = new Mitarbeiter(MitarbeiterService.GetUser(mitarbeiterid).ToZeiterfassungUser());
			isabschliessbar = UeberstundenService.IsMonatAbschliessbar(mitarbeiterid, monat, ref AbschliessbarInfo, ge);
			if (isabschliessbar && ArbeitstagService.ErmittleKritischeFehler(monat, ma, ref AbschliessbarInfo) > 0)
				isabschliessbar = false;
			return isabschliessbar;
		}

		/// <summary>
		/// Release requires global and per-employee activation, edit rights, a closed month, isMVor
		/// false and an open following month. Its checks go through
		/// SingletonBusinessFacade.Instance rather than this instance.
		/// </summary>
		public bool IsMonatFreigebbar(ulong mitarbeiterid, DateTime monat, GlobaleEinstellungen ge = null)
		{
			bool isfreigebbar = false;
			if (ge == null)
			{
				ge = SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen();
			}
			if (ge != null && ge.ZeiterfassungAktiv && ge.ZeiterfassungAktivSeit.HasValue)
			{
				// Prüfen ob Für Mitarbeiter die Zeiterfassung Aktiv..
				MitarbeiterEinstellungen meinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiterid, false);
				if (meinstellungen.ZeiterfassungAktiv && meinstellungen.ZeiterfassungAktivSeit.HasValue)
				{
					bool isAbAbl = LoggedUserMayEditTimeStampsOfUser((long)mitarbeiterid);

					// isMabg holds the negation of "closed", so the later !isMabg requires the
					// month to be closed.
					bool isMabg =
						!SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(mitarbeiterid, monat);

					bool isMVor =
						DateTimeUtil.IsMonthLess(monat, meinstellungen.ZeiterfassungAktivSeit.Value.DateTime);

					bool isMFolge = 
						SingletonBusinessFacade.Instance.IsMindEinFolgemonatAbgeschlossen(mitarbeiterid, monat);

					// Example: with edit rights, January closed, January not flagged by
					// IsMonthLess and February still open, the result is true; closing February
					// makes it false.
					isfreigebbar = isAbAbl && !isMabg && !isMVor &&
					               !isMFolge;
				}

			}
			return isfreigebbar;
		}

		public bool IstInnerhalbVonAbgeschlossenenMonat(DateTimeOffset zeitpunkt, long mitarbeiterId)
		{
			// The offset's local DateTime is used without converting to another zone, and the long
			// id is cast to ulong.
			return IsMonatAbgeschlossen((ulong)mitarbeiterId, zeitpunkt.DateTime);
		}

		public void MonatsabschlussSpeichern(Mitarbeiter mitarbeiter, DateTime monat, double? standardKonto, string kommentar, List<ZuschlagProTag> monatsZuschlage)
		{
			UeberstundenService.MonatsabschlussSpeichern(mitarbeiter, monat, standardKonto, kommentar, monatsZuschlage);
		}
		public int MonatsabschlussProTagSpeichern(List<ZeitbuchungMonatsabschluss> zeitbuchungMonatsabschluss, MetaZeitbuchungMonatsabschluss metaZeitbuchungMonatsabschluss, List<ZuschlagProTag> zuschlageAll)
		{
			// Additionally passes the ID of the logged-in user from SingletoneUM4.Instance.am to
			// the service.
			return UeberstundenService.MonatsabschlussProTagSpeichern(zeitbuchungMonatsabschluss, metaZeitbuchungMonatsabschluss, zuschlageAll, SingletoneUM4.Instance.am.LoggedUser.ID);
		}
		public void MonatsfreigabeSpeichern(ulong mitarbeiterId, DateTime monat, string kommentar)
		{
			UeberstundenService.MonatsfreigabeSpeichern(mitarbeiterId, monat, kommentar);
		}

		/// <summary>
		/// Passes the connection string straight to SyncWawiService and returns its sync info.
		/// </summary>
		public WawiSyncInfo SyncWawi(string wawiConnectionString)
		{

			return SyncWawiService.SyncWawi(wawiConnectionString);
		}

		/// <summary>
		/// This method and the following customer, project, employee and report methods forward to
		/// their services without further logic.
		/// </summary>
		public List<Projekt> ErmittleNichtZugeordneteProjekte(Kunde kunde)
		{
			return ProjektService.ErmittleNichtZugeordneteProjekte(kunde);
		}
		public List<Mitarbeiter> ErmittleNichtZugeordneteMitarbeiter(Projekt projekt)
		{
			return ProjektService.ErmittleNichtZugeordneteMitarbeiter(projekt);
		}
		public List<Kunde> ErmittleKunden(bool nurAktive = true)
		{
			return KundenService.GetAlleKunden(nurAktive);
		}
		public Kunde ErmittleKunde(ulong kundeId)
		{
			return KundenService.ErmittleKunde(kundeId);
		}

		public List<Mitarbeiter> ErmittleMitarbeiter()
		{
			return MitarbeiterService.ErmittleMitarbeiter();
		}
		public Mitarbeiter GetMitarbeiter(ulong id)
		{
			return MitarbeiterService.GetMitarbeiter(id);
		}


		public List<Projekt> ErmittleProjekte()
		{
			return ProjektService.ErmittleAlleProjekte();
		}
		public List<Artikel> ErmittleMitarbeiterNichtZugeordneteTypen(Mitarbeiter mitarbeiter)
		{
			return MitarbeiterService.ErmittleMitarbeiterNichtZugeordneteTypen(mitarbeiter);
		}
		public List<Artikel> ErmittleMitarbeiterZugeordneteTypen(Mitarbeiter mitarbeiter)
		{
			return MitarbeiterService.ErmittleMitarbeiterZugeordneteTypen(mitarbeiter);
		}
		public StringHashMap GetJahresverlaufKontenPdf(AuswertungMonatsberichtParameter monatsberichtParameter)
		{
			return MonatsberichtService.GetJahresverlaufKontenPdf(monatsberichtParameter);
		}
		public StringHashMap GetJahresverlaufKontenAbteilungPdf(AbteilungenMonat abtMonat)
		{
			return MonatsberichtService.GetJahresverlaufKontenAbteilungPdf(abtMonat);
		}

		/// <summary>
		/// The work-time, target-time, break and shift queries below also forward straight to their
		/// services.
		/// </summary>
		public WorktimeInfo GetWorkTimeOnDay(DateTime tagesdatum, Mitarbeiter mitarbeiter)
		{
			return MitarbeiterService.GetWorkTimeOnDay(tagesdatum, mitarbeiter);
		}

		public TimeSpan GetSollArbeitszeit(DateTime tagesdatum, ulong mitarbeiterId)
		{
			return MitarbeiterService.GetSollArbeitszeit(tagesdatum, mitarbeiterId);
		}
		public TimeSpan getPausenDauerForAtreitsZeit(ulong userId, DateTime tag)
		{
			return ArbeitstagService.getPausenDauerForAtreitsZeit(userId, tag);
		}
		public bool IstSchichtbetriebAmTag(DateTime tagesdatum, Mitarbeiter mitarbeiter)
		{
			return MitarbeiterService.IstSchichtbetriebAmTag(tagesdatum, mitarbeiter);
		}

		

		/// <summary>
		/// A full day is capped at exactly 24 hours; otherwise the limit comes from the cached
		/// global settings.
		/// </summary>
		public TimeSpan GetMaxArtbeitZeit(bool isFullDay = false)
		{
			if (isFullDay)
			{
				return new TimeSpan(24, 0, 0);

			}
			else
			{
				
				return GlobalCache.Instance.GlobaleEinstellungen.GetMaxArtbeitZeit();
			}
				
		}

		/// <summary>
		/// Reads and writes global parameters by key through EinstellungenService; the setter
		/// returns the service's bool.
		/// </summary>
		public string GetUM4GlobalParameter(string name)
		{
			return EinstellungenService.GetGlobalParameter(name);
		}

		public bool SetGlobalParameter(string key, string value)
		{
			return EinstellungenService.SetGlobalParameter(key, value);
		}

		/// <summary>
		/// Prüft ob zu im Termin sich die Termine des MAs im geschätzten Zeitraum überschneiden (bspw. Urlaub zu Krank)
		/// </summary>
		private EntryCreationWarningLevel CheckCalenderEntryPrio(CalendarEntry calendarEntry, Dictionary<string, string> resDict)
		{
			// Loads the same user's entries in the entry's date range, drops the entry itself and
			// any deleted ones, and keeps those for which collidesWith returns true. Each hit adds
			// a user notification, and any hit turns the result from OK into WARN_BUT_SAVEABLE.
			AppLogManager.Info($"CalendarEntry, CheckCalenderEntryPrio Start: FoundID({calendarEntry.ID}), UserId({calendarEntry.User.ID}), startDate({calendarEntry.EntryStart.ToShortDateString()}), endDate({calendarEntry.EntryEnd.ToShortDateString()}), Typ({calendarEntry.Type.AbsName}), Status({calendarEntry.ActualStatus}), priority({calendarEntry.Type.prioritaet})...", LogAppModul.None);

			EntryCreationWarningLevel result = EntryCreationWarningLevel.OK;

			string contentErrorText = string.Empty;

			Console.WriteLine($"CheckCalenderEntryPrio {calendarEntry.ID}");

			var collidingEntries = SingletoneUM4.Instance.am.GetCalendarEntriesOfUser(calendarEntry.User.ID, calendarEntry.EntryStart, calendarEntry.EntryEnd, true, true, false);
			// A null query result is treated as no entries, so the loops below run over an empty
			// list.
			if (collidingEntries == null) collidingEntries = new CalendarEntryList();
			foreach (CalendarEntry tmpCE in collidingEntries)
			{
				if (tmpCE.ID == calendarEntry.ID)
				{
					// The loop stops right after Remove, so enumeration does not continue over the
					// changed collection; only the first entry with the same ID is removed.
					collidingEntries.Remove(tmpCE);
					break;
				}
			}
			var collidingEntriesAvtive = new List<CalendarEntry>();
			foreach (CalendarEntry tmpCE in collidingEntries)
			{
				if (!tmpCE.IsDeleted) collidingEntriesAvtive.Add(tmpCE);
			}
			string resString = string.Empty;
			foreach (CalendarEntry tmpCE in collidingEntriesAvtive)
			{
				resString = resString + tmpCE.ToString() + ";";
			}
			AppLogManager.Info(string.Format("In der Zeit zwischen {0} und {1} gefunden: {2}", calendarEntry.EntryStart.ToShortDateString(), calendarEntry.EntryEnd.ToShortDateString(), resString), LogAppModul.None);
			List<CalendarEntry> collidingCalendarEntries = new List<CalendarEntry>();
			foreach (CalendarEntry tmpCE in collidingEntriesAvtive)
			{
				if (calendarEntry.collidesWith(tmpCE, true))
					collidingCalendarEntries.Add(tmpCE);
			}
			foreach (CalendarEntry foundCE in collidingCalendarEntries)
			{
				// An entry of a different type warns only when both priorities are above 2; e.g.
				// an entry with priority 2 against one with priority 5 produces no warning.
				if (foundCE.Type.ID != calendarEntry.Type.ID
					&& foundCE.Type.prioritaet > 2
					&& calendarEntry.Type.prioritaet > 2 )
				{
					AppLogManager.Info($"CalendarEntry, during this period they found 'different' entrytype, FoundID({foundCE.ID}), UserId({foundCE.User.ID}), startDate({foundCE.EntryStart.ToShortDateString()}), endDate({foundCE.EntryEnd.ToShortDateString()}), Typ({foundCE.Type.AbsName}), Status({foundCE.ActualStatus}), priority({foundCE.Type.prioritaet})...", LogAppModul.None);
					// The resource text is a format template filled with type name, user full
					// name, start and end date.
					resDict.TryGetValue("DialogUeberstundenEntryCollision", out contentErrorText);
					string msg = string.Format(contentErrorText, foundCE.Type.AbsName, foundCE.User.UserFullName, foundCE.EntryStart.ToShortDateString(), foundCE.EntryEnd.ToShortDateString());
					CreateEvaluateWarningLevel(calendarEntry, msg, AType.ATUserNotification, ActionMessageTyp.WarningSameBookingClash);
					result = EntryCreationWarningLevel.WARN_BUT_SAVEABLE;
				}
			}

			// Entries of the same type warn regardless of priority; these are exactly the entries
			// the previous loop skipped. Their template receives type name, start and end date.
			foreach(CalendarEntry foundCE in collidingCalendarEntries.FindAll(entry => entry.Type.ID == calendarEntry.Type.ID))
				{
				AppLogManager.Info($"CalendarEntry, during that period, they found the 'same' entrytype , FoundID({foundCE.ID}), UserId({foundCE.User.ID}), startDate({foundCE.EntryStart.ToShortDateString()}), endDate({foundCE.EntryEnd.ToShortDateString()}), Typ({foundCE.Type.AbsName}), Status({foundCE.ActualStatus})...", LogAppModul.None);
				resDict.TryGetValue("DialogCalendarEntryMSGGleicTypInGleichPeriod", out contentErrorText);
				string msg = string.Format(contentErrorText, foundCE.Type.AbsName, foundCE.EntryStart.ToShortDateString(), foundCE.EntryEnd.ToShortDateString());

				CreateEvaluateWarningLevel( calendarEntry, msg, AType.ATUserNotification, ActionMessageTyp.WarningSameBookingClashSameTyp);
				result = EntryCreationWarningLevel.WARN_BUT_SAVEABLE;
				AppLogManager.Info($"CalendarEntry, during that period, they found the 'same' entrytype" , LogAppModul.None);
			}

			return result;
		}

		/// <summary>
		/// Posts a user-facing action message through SingletoneUM4.Instance.am with the message as
		/// both short and long text. The message is tied to the entry's user when that user exists
		/// with a non-zero ID, otherwise to the logged-in user.
		/// </summary>
		private void CreateEvaluateWarningLevel(CalendarEntry calendarEntry, string message, AType aType, ActionMessageTyp actionMessageTyp)
		{
			ActionMessageEX aup = new ActionMessageEX();
			if (calendarEntry != null && calendarEntry.User != null && calendarEntry.User.ID != 0)
			{
				aup.AssociatedUser = calendarEntry.User;

			}
			else
			{
				aup.AssociatedUser = SingletoneUM4.Instance.am.LoggedUser;
			}
			aup.ShortText = message;
			aup.LongText = aup.ShortText;
			aup.ActionType = aType;
			aup.dontAskTyp = actionMessageTyp;
			SingletoneUM4.Instance.am.InsertActionInfo(aup);
			
		}



	}
}
