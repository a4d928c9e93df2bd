/*
 * Static facade over LicensManager. Most methods ask the active licence whether a module is
 * enabled, or for its organisation name, licence type, validity and user limits. The exceptions
 * are the used-user count, which comes from LicensDB, and the demo limit and reset, which go to
 * LicensManager directly. Only the net-time check handles a missing licence first.
 */
using Evrolor.Common;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Database;
using EvroLor.Utils.Licence;
using System;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class LicService
    {
        /// <summary>
        /// Delegates to LicensManager; the following checks read LicensManager.ActiveLicense again
        /// on every call.
        /// </summary>
        public static void ResetLicense()
        {
            LicensManager.ResetLicense();
        }
        public static bool IsZuschlagLizenzAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.Zuschlaege);
        }
        public static bool IsNettoZeitLizenzAktiviert()
        {
            // With no licence loaded, the net-time module counts as enabled; the other checks go
            // to ActiveLicense without this test.
            if (LicensManager.IsLicenceNull()) return true;

            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.NettoArbeitsZeit);
        }
        public static bool IsZeiterfassungAktiviert()
        {
            return LicensManager.ActiveLicense.IsZeiterfassungAktiviert();
        }

        public static bool IsZEProjectsAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.Projects);
        }
        public static bool IsZETypesAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.Types);
        }
        public static bool IsAnwesenheitsUebersichtAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.Anwesenheit);
        }
        public static string GetLicensOrgName()
        {
            return LicensManager.ActiveLicense.OrgName;
        }
        /// <summary>
        /// With the default ProduktList.keine, the licence decides what type to report.
        /// </summary>
        public static string GetLicensTyp(ProduktList produkt = ProduktList.keine)
        {
            return LicensManager.ActiveLicense.GetlicenseType(produkt);
        }
        public static bool GetValidityAlways(ModulList modul)
        {
            return LicensManager.ActiveLicense.GetValidityAlways(modul);
        }
        public static bool GetValidityAlways(ProduktList produkt)
        {
            return LicensManager.ActiveLicense.GetValidityAlways(produkt);
        }
        public static DateTime GetValidityLimit(ModulList modul)
        {
            return LicensManager.ActiveLicense.GetValidityLimit(modul);
        }
        public static DateTime GetValidityLimit(ProduktList produkt)
        {
            return LicensManager.ActiveLicense.GetValidityLimit(produkt);
        }
        public static bool IsReminderAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.Reminder);
        }
        public static int GetActiveUserCount(ProduktList produkt)
        {
            return LicensManager.ActiveLicense.GetActiveUsersCount(produkt);
        }
        /// <summary>
        /// Counted from the database, not read from the licence; set it against GetActiveUserCount
        /// to compare used and allowed users.
        /// </summary>
        public static int GetUsedActiveUserCount()
        {
            return LicensDB.GetUsedActiveUserCount();
        }
        /// <summary>
        /// The setting enum is turned into its Description text through EnumUtil before being
        /// passed; isReset is forwarded unchanged.
        /// </summary>
        public static DateTime GetDemoValidityLimit(UM4GlobaleEinstellung DemoDate, bool isReset = false)
        {
            return LicensManager.GetDemoValidityLimit(EnumUtil.Description(DemoDate), isReset);
        }
        public static bool IsPersonalModulAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.Personal);
        }
        public static bool IsHistorischeArbeitszeitenModulAktiviert()
        {
            return LicensManager.ActiveLicense.IsModulAktiviert(ModulList.HistorischeArbeitszeiten);
        }
    }
}
