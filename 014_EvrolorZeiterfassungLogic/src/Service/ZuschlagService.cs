/*
 * Keeps the Zuschlag settings and the monthly per-employee Zuschlag balances, and recalculates
 * those balances month by month. Saving settings clears the cached settings and reruns the
 * calculation for the employees from MitarbeiterService.ErmittleMitarbeiter. Each calculation
 * moves its start to a first of month no earlier than the global and employee start of time
 * recording or the first non-closed month. It then walks forward to the current month or the
 * retirement month, carrying a taxed and a tax-free balance that starts from the previous month's
 * stored values. Depending on the global auto-conversion switch, each month either stores the
 * carried balance and later cancels that month's conversion entries, or books the balance as
 * month-end conversion entries and stores zero.
 */
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using System;
using System.Collections.Generic;
using System.Linq;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data.Overtime;

namespace Evrolor.Zeiterfassung.Logic.Service
{
	public class ZuschlagService
	{
        public static void SaveZuschlagEinstellungen(Zuschlag zuschlag)
        {
            DateTime? oldDate = null;
            // The recalculation starts from the month of ValidFrom, for new and existing settings
            // alike.
            if (zuschlag.id > 0)
            {
                oldDate = zuschlag.ValidFrom;
            }
            ZuschlagDB.SaveZuschlagEinstellungen(zuschlag);
            // Clears the cached settings so the cache no longer holds the state from before this
            // save or delete.
            GlobalCache.Instance.ZuschlagEinstellungen = null;

            ZuschlagBerechnung(oldDate ?? zuschlag.ValidFrom);
        }

        public static ZuschlagEinstellungen GetZuschlagEinstellungen()
        {
            // Reads the cached settings, whereas GetZuschlagEinstellungenAusDB goes to the
            // database on every call.
            return GlobalCache.Instance.ZuschlagEinstellungen;
        }

        public static ZuschlagEinstellungen GetZuschlagEinstellungenAusDB()
        {
            return ZuschlagDB.GetZuschlagEinstellungen();
        }

        public static void DeleteZuschlagEinstellungen(int zuschlagId)
        {
            ZuschlagDB.DeleteZuschlagEinstellungen(zuschlagId);
            GlobalCache.Instance.ZuschlagEinstellungen = null;
        }

        public static void SaveZuschlagSaldo(ulong userId, DateTime monat, TimeSpan saldoTax, TimeSpan saldoTaxFree)
        {
            ZuschlagDB.SaveZuschlagSaldo(userId, monat, saldoTax, saldoTaxFree);
        }

        public static DateTime GetZuschlagValidFrom(int zuschlagId)
        {
            return ZuschlagDB.GetZuschlagValidFrom(zuschlagId);
        }

        public static KeyValuePair<TimeSpan, TimeSpan>? GetZuschlagSaldo(ulong userId, DateTime monat)
        {
            return ZuschlagDB.GetZuschlagSaldo(userId, monat);
        }

        public static void ZuschlagBerechnung(DateTime startDate)
        {
            GlobaleEinstellungen globalerEinstellungen = GlobalCache.Instance.GlobaleEinstellungen;
            // The global switches are checked here as well as in the list overload, so employees
            // are not loaded when the feature is off.
            if(!globalerEinstellungen.ZeiterfassungAktiv)
            {
                return;
            }
            if(!globalerEinstellungen.ZuschlagIsAktiv)
            {
                return;
            }

            List<Mitarbeiter> users = MitarbeiterService.ErmittleMitarbeiter();
            List<(ulong, DateTime)> mitarbeiterListe = new List<(ulong, DateTime)>();
            foreach (var mitarbeiter in users)
            {
                // Every employee gets the same start date. Per-employee checks and clamping happen
                // in the list overload.
                mitarbeiterListe.Add((mitarbeiter.ID, startDate));
            }
            ZuschlagBerechnung(mitarbeiterListe);
        }

        /// <summary>
        /// Recalculates the balances of one employee, cancelling conversion entries for this
        /// employee's stored months only.
        /// </summary>
        public static void ZuschlagBerechnung(ulong userId, DateTime startDate)
        {
            GlobaleEinstellungen globalerEinstellungen = GlobalCache.Instance.GlobaleEinstellungen;
            if(!globalerEinstellungen.ZeiterfassungAktiv)
            {
                return;
            }
            if(!globalerEinstellungen.ZuschlagIsAktiv)
            {
                return;
            }

            MitarbeiterEinstellungen UserEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(userId, false);
            if(!UserEinstellungen.ZeiterfassungAktiv)
            {
                return;
            }
            // ZuschlagAktivMA is nullable. Null counts as enabled, and only an explicit false
            // skips the employee.
            if(UserEinstellungen.ZuschlagAktivMA != null && UserEinstellungen.ZuschlagAktivMA == false)
            {
                return;
            }
            if(UserEinstellungen.KeineZeitBuchungen)
            {
                return;
            }

            // The start is truncated to the 1st and then pushed to the later global or employee
            // start date. For example, a start on the 15th becomes the 1st, and an employee start
            // on the 10th of a later month replaces it and is truncated again below.
            startDate = new DateTime(startDate.Year, startDate.Month, 1);
            if(globalerEinstellungen.ZeiterfassungAktivSeit.HasValue)
            {
                if(globalerEinstellungen.ZeiterfassungAktivSeit.Value.Date > startDate)
                {
                    startDate = globalerEinstellungen.ZeiterfassungAktivSeit.Value.Date;
                }
            }
            if(UserEinstellungen.ZeiterfassungAktivSeit.HasValue)
            {
                if(UserEinstellungen.ZeiterfassungAktivSeit.Value.Date > startDate)
                {
                    startDate = UserEinstellungen.ZeiterfassungAktivSeit.Value.Date;
                }
            }
            // Months before the first non-closed month are never recalculated, so the start is
            // moved forward to it.
            DateTime ersteNichtAbgeschlossenenMonat = SingletonBusinessFacade.Instance.GetErsteNichtAbgeschlossenenMonat(userId);
            if(startDate < ersteNichtAbgeschlossenenMonat)
            {
                startDate = ersteNichtAbgeschlossenenMonat;
            }

            // Truncates again because the clamps above may have set a mid-month day. The loop
            // relies on first-of-month values so that AddMonths keeps landing on the 1st.
            startDate = new DateTime(startDate.Year, startDate.Month, 1);
            DateTime startDateTmp = startDate;
            // The end is the 1st of the current month and the loop bound is inclusive, so the
            // current month is processed too.
            DateTime endDateTmp = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);

            Mitarbeiter user = MitarbeiterService.GetMitarbeiter(userId);
            if(user.RetirementDate.HasValue)
            {
                // A retirement date in the year 2200 is left out of the end clamp.
                if(user.RetirementDate.Value.Year != 2200)
                {
                    // The comparison uses the full retirement date, and the end is then set to
                    // that month's 1st, so the retirement month itself is still calculated.
                    if(endDateTmp > user.RetirementDate.Value)
                    {
                        endDateTmp = new DateTime(user.RetirementDate.Value.Year, user.RetirementDate.Value.Month, 1);
                    }
                }
            }

            bool nurUrlaubsgeld = false;
            bool addWochenfeiertage = true;
            // showZeiten and monatIsok are passed by ref, so any value the report sets for one
            // month is what the next month's call receives.
            bool showZeiten = false;
            bool monatIsok = false;

            // The opening balance is the stored balance of the month before the start: Key is the
            // taxed part and Value the tax-free part, matching the order used by
            // SaveZuschlagSaldo. With no stored row, both start at zero.
            var ueberstundenauszaehlung = ZuschlagDB.GetZuschlagSaldo(userId, startDateTmp.AddMonths(-1));
            TimeSpan saldoTax;
            TimeSpan saldoTaxFree;
            if(ueberstundenauszaehlung.HasValue)
            {
                saldoTax = ueberstundenauszaehlung.Value.Key;
                saldoTaxFree = ueberstundenauszaehlung.Value.Value;
            }
            else
            {
                saldoTax = TimeSpan.Zero;
                saldoTaxFree = TimeSpan.Zero;
            }

            // Collects each month whose balance is stored, so that its automatic conversion
            // entries are cancelled once the loop ends.
            List<(ulong, DateTime)> deleteJobList = new List<(ulong, DateTime)>();

            while(startDateTmp <= endDateTmp)
            {
                // Builds the month's report, which supplies the Zuschlag values and the hour
                // figures subtracted below.
                MonatsAllWerte allWerte = MonatsberichtService.getMonatsberichtTageEinzeln(user, startDateTmp, nurUrlaubsgeld, addWochenfeiertage, ref showZeiten, ref monatIsok, false);

                // The boolean selects the taxed (false) or tax-free (true) sum for the month.
                TimeSpan monatsauszahlungTax = allWerte.ZuschlagWerte.GetSumOfMonatOfProzent(startDateTmp, false);
                TimeSpan monatsauszahlungTaxFree = allWerte.ZuschlagWerte.GetSumOfMonatOfProzent(startDateTmp, true);

                // With automatic conversion the whole balance, less the hours paid out, is booked
                // as overtime entries for the month and the stored balance is reset to zero. The
                // month's converted hours include that conversion entry itself, so they are not
                // subtracted here.
                if(globalerEinstellungen.ZuschlagAutoUmwandlung)
                {
                    saldoTax += monatsauszahlungTax - TimeSpan.FromHours(allWerte.ZuschlageZahlungTax);
                    saldoTaxFree += monatsauszahlungTaxFree - TimeSpan.FromHours(allWerte.ZuschlageZahlungTaxFree);

                    // Each call creates or updates one conversion entry for the month, and the
                    // stored balance becomes zero.
                    ZuschlagUmwandlung(userId, startDateTmp, saldoTax, UberstundenEintragArt.HOLIDAY_BONUS);
                    ZuschlagUmwandlung(userId, startDateTmp, saldoTaxFree, UberstundenEintragArt.HOLIDAY_BONUS_FREE);
                    ZuschlagDB.SaveZuschlagSaldo(userId, startDateTmp, new TimeSpan(), new TimeSpan());
                    saldoTax = new TimeSpan();
                    saldoTaxFree = new TimeSpan();
                }
                else
                {
                    // The report figures are in hours and the balance is a TimeSpan. For example,
                    // a 5h balance plus 3h accrued, minus 2h converted and 1h paid, gives 5h
                    // stored for the month.
                    saldoTax = saldoTax + monatsauszahlungTax - TimeSpan.FromHours(allWerte.UeberstundenAusZuschlageTax) - TimeSpan.FromHours(allWerte.ZuschlageZahlungTax);
                    saldoTaxFree = saldoTaxFree + monatsauszahlungTaxFree - TimeSpan.FromHours(allWerte.UeberstundenAusZuschlageTaxFree) - TimeSpan.FromHours(allWerte.ZuschlageZahlungTaxFree);

                    ZuschlagDB.SaveZuschlagSaldo(userId, startDateTmp, saldoTax, saldoTaxFree);
                    deleteJobList.Add((userId, startDateTmp));
               
                }
                // Adding a month to a first-of-month date stays on the 1st, so the loop reaches
                // endDateTmp exactly.
                startDateTmp = startDateTmp.AddMonths(1);
            }

            if(deleteJobList.Count > 0)
            {
                DeleteAutoZuschlagUmwandlung(deleteJobList);
            }
        }

        /// <summary>
        /// Batch form taking (employee id, start date) pairs. Each pair gets the same checks,
        /// clamping and monthly walk, and one cancellation list is shared across all employees and
        /// sent once at the end.
        /// </summary>
        public static void ZuschlagBerechnung(List<(ulong, DateTime)> mitarbeiterListe)
        {
            if(mitarbeiterListe == null || mitarbeiterListe.Count == 0)
            {
                return;
            }
            GlobaleEinstellungen globalerEinstellungen = GlobalCache.Instance.GlobaleEinstellungen;
            if(!globalerEinstellungen.ZeiterfassungAktiv)
            {
                return;
            }
            if(!globalerEinstellungen.ZuschlagIsAktiv)
            {
                return;
            }

            List<(ulong, DateTime)> deleteJobList = new List<(ulong, DateTime)>();

            // Skipped employees are passed over with continue, so the rest of the batch still
            // runs.
            foreach (var id in mitarbeiterListe)
            {
                ulong userId = id.Item1;
                DateTime startDate = id.Item2;

                MitarbeiterEinstellungen UserEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(userId, false);
                if(!UserEinstellungen.ZeiterfassungAktiv)
                {
                    continue;
                }
                if(UserEinstellungen.ZuschlagAktivMA != null && UserEinstellungen.ZuschlagAktivMA == false)
                {
                    continue;
                }
                if(UserEinstellungen.KeineZeitBuchungen)
                {
                    continue;
                }

                startDate = new DateTime(startDate.Year, startDate.Month, 1);
                if(globalerEinstellungen.ZeiterfassungAktivSeit.HasValue)
                {
                    if(globalerEinstellungen.ZeiterfassungAktivSeit.Value.Date > startDate)
                    {
                        startDate = globalerEinstellungen.ZeiterfassungAktivSeit.Value.Date;
                    }
                }
                if(UserEinstellungen.ZeiterfassungAktivSeit.HasValue)
                {
                    if(UserEinstellungen.ZeiterfassungAktivSeit.Value.Date > startDate)
                    {
                        startDate = UserEinstellungen.ZeiterfassungAktivSeit.Value.Date;
                    }
                }
                DateTime ersteNichtAbgeschlossenenMonat = SingletonBusinessFacade.Instance.GetErsteNichtAbgeschlossenenMonat(userId);
                if(startDate < ersteNichtAbgeschlossenenMonat)
                {
                    startDate = ersteNichtAbgeschlossenenMonat;
                }

                startDate = new DateTime(startDate.Year, startDate.Month, 1);
                DateTime startDateTmp = startDate;
                DateTime endDateTmp = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);

                Mitarbeiter user = MitarbeiterService.GetMitarbeiter(userId);
                if(user.RetirementDate.HasValue)
                {
                    if(user.RetirementDate.Value.Year != 2200)
                    {
                        if(endDateTmp > user.RetirementDate.Value)
                        {
                            endDateTmp = new DateTime(user.RetirementDate.Value.Year, user.RetirementDate.Value.Month, 1);
                        }
                    }
                }

                bool nurUrlaubsgeld = false;
                bool addWochenfeiertage = true;
                bool showZeiten = false;
                bool monatIsok = false;

                var ueberstundenauszaehlung = ZuschlagDB.GetZuschlagSaldo(userId, startDateTmp.AddMonths(-1));
                TimeSpan saldoTax;
                TimeSpan saldoTaxFree;
                if(ueberstundenauszaehlung.HasValue)
                {
                    saldoTax = ueberstundenauszaehlung.Value.Key;
                    saldoTaxFree = ueberstundenauszaehlung.Value.Value;
                }
                else
                {
                    saldoTax = TimeSpan.Zero;
                    saldoTaxFree = TimeSpan.Zero;
                }

                while(startDateTmp <= endDateTmp)
                {
                    MonatsAllWerte allWerte = MonatsberichtService.getMonatsberichtTageEinzeln(user, startDateTmp, nurUrlaubsgeld, addWochenfeiertage, ref showZeiten, ref monatIsok, false);

                    TimeSpan monatsauszahlungTax = allWerte.ZuschlagWerte.GetSumOfMonatOfProzent(startDateTmp, false);
                    TimeSpan monatsauszahlungTaxFree = allWerte.ZuschlagWerte.GetSumOfMonatOfProzent(startDateTmp, true);

                    // Here both the converted and the paid hours are subtracted before the
                    // auto-conversion branch, so the converted amount is the balance net of both.
                    saldoTax = saldoTax + monatsauszahlungTax - TimeSpan.FromHours(allWerte.UeberstundenAusZuschlageTax) - TimeSpan.FromHours(allWerte.ZuschlageZahlungTax);
                    saldoTaxFree = saldoTaxFree + monatsauszahlungTaxFree - TimeSpan.FromHours(allWerte.UeberstundenAusZuschlageTaxFree) - TimeSpan.FromHours(allWerte.ZuschlageZahlungTaxFree);

                    if(globalerEinstellungen.ZuschlagAutoUmwandlung)
                    {
                        ZuschlagUmwandlung(userId, startDateTmp, saldoTax, UberstundenEintragArt.HOLIDAY_BONUS);
                        ZuschlagUmwandlung(userId, startDateTmp, saldoTaxFree, UberstundenEintragArt.HOLIDAY_BONUS_FREE);
                        // After conversion, the month's stored balance and the carried balance
                        // restart at zero.
                        ZuschlagDB.SaveZuschlagSaldo(userId, startDateTmp, new TimeSpan(), new TimeSpan());
                        saldoTax = new TimeSpan();
                        saldoTaxFree = new TimeSpan();
                    }
                    else
                    {
                        ZuschlagDB.SaveZuschlagSaldo(userId, startDateTmp, saldoTax, saldoTaxFree);
                        deleteJobList.Add((userId, startDateTmp));
                    }
                    startDateTmp = startDateTmp.AddMonths(1);
                }
            }

            if(deleteJobList.Count > 0)
            {
                DeleteAutoZuschlagUmwandlung(deleteJobList);
            }
        }

        /// <summary>
        /// Books a balance as one overtime calendar entry at 23:59:59 on the month's last day. An
        /// entry already there with the same user, time and type is updated instead of duplicated,
        /// so repeated recalculation overwrites rather than adds.
        /// </summary>
        private static void ZuschlagUmwandlung(ulong userID, DateTime month, TimeSpan saldo, UberstundenEintragArt eintragArt)
        {
            int daysInMonth = DateTime.DaysInMonth(month.Year, month.Month);
            DateTime lastDay = new DateTime(month.Year, month.Month, daysInMonth, 23, 59, 59);

            //Eintragstyp ermitteln
            CalendarEntryTypeList calEntryTypeList = CalendarEntryDB.GetCalendarEntryTypes();
            calEntryTypeList.Sort((e1, e2) => e1.ID.CompareTo(e2.ID)); // DB sends a list sorted by Name, we need it sorted by ID
            CalendarEntry calendarEntry = new CalendarEntry();
            calendarEntry.Type = new CalendarEntryType();
            // The temporary type only carries the CalClass for the lambda below and is then
            // replaced by the matching type from the list. That type must exist, since its ID is
            // read below.
            calendarEntry.Type.CalClass = eintragArt == UberstundenEintragArt.HOLIDAY_BONUS ? "ZUSCHLAGE_TAX_CONV" : "ZUSCHLAGE_FREE_CONV";
            calendarEntry.Type = calEntryTypeList.Where(et => et.CalClass == calendarEntry.Type.CalClass).FirstOrDefault();

            calendarEntry.UserID = userID;
            // The cast truncates toward zero, so 90.5 minutes becomes 90 and -1.5 becomes -1.
            int saldoMinutes = (int)saldo.TotalMinutes;
            int existingEntryId = ZuschlagDB.GetZuschlagSaldoUMEntry(calendarEntry.UserID, lastDay, calendarEntry.Type.ID);
            if(existingEntryId > 0)
            {
                ZuschlagDB.UpdateZuschlagSaldoUMEntry(existingEntryId, saldoMinutes);
            }
            else
            {
                // Start and end are the same instant, so the entry has no duration and carries its
                // value only in OverTime.
                calendarEntry.EntryStart = lastDay;
                calendarEntry.EntryEnd = lastDay;
                calendarEntry.OverTime = saldoMinutes;

                calendarEntry.Comment = "System: automatische Umbuchung v. Zuschlaegen";

                ZuschlagDB.CreateZuschlagSaldoUMEntry(calendarEntry);
            }
        }

        /// <summary>
        /// For each (employee, month) pair, targets both conversion types at 23:59:59 on the
        /// month's last day. This is the same timestamp ZuschlagUmwandlung writes, so the entries
        /// it created can be matched.
        /// </summary>
        private static void DeleteAutoZuschlagUmwandlung(List<(ulong, DateTime)> deleteJobList)
        {
            if (deleteJobList == null || deleteJobList.Count == 0) return;

            List<(ulong, DateTime, CalendarEntry)> deleteJobList2 = new List<(ulong, DateTime, CalendarEntry)>();
            
            //Eintragstyp ermitteln
            CalendarEntryTypeList calEntryTypeList = CalendarEntryDB.GetCalendarEntryTypes();
            calEntryTypeList.Sort((e1, e2) => e1.ID.CompareTo(e2.ID)); // DB sends a list sorted by Name, we need it sorted by ID

            foreach(var delJob in deleteJobList)
            {
                int daysInMonth = DateTime.DaysInMonth(delJob.Item2.Year, delJob.Item2.Month);
                // The timestamp must match the one built in ZuschlagUmwandlung exactly, or the
                // entries to cancel are not found.
                DateTime lastDay = new DateTime(delJob.Item2.Year, delJob.Item2.Month, daysInMonth, 23, 59, 59);

                CalendarEntry calendarEntryTax = new CalendarEntry();
                calendarEntryTax.Type = new CalendarEntryType();
                calendarEntryTax.Type.CalClass = "ZUSCHLAGE_TAX_CONV";
                calendarEntryTax.Type = calEntryTypeList.Where(et => et.CalClass == calendarEntryTax.Type.CalClass).FirstOrDefault();

                deleteJobList2.Add((delJob.Item1, lastDay, calendarEntryTax));

                CalendarEntry calendarEntryTaxFree = new CalendarEntry();
                calendarEntryTaxFree.Type = new CalendarEntryType();
                calendarEntryTaxFree.Type.CalClass = "ZUSCHLAGE_FREE_CONV";
                calendarEntryTaxFree.Type = calEntryTypeList.Where(et => et.CalClass == calendarEntryTaxFree.Type.CalClass).FirstOrDefault();

                deleteJobList2.Add((delJob.Item1, lastDay, calendarEntryTaxFree));
                
            }
            // All taxed and tax-free targets are passed in one call, two per month and employee.
            ZuschlagDB.CancelZuschlagSaldoUMEntry(deleteJobList2);
        }
    }
}
