/*
 * Defines one display row of a time report. A row is either a day's bookings or, with
 * IsWochensumme set, a week total. Nearly every value arrives as ready-formatted text, so the
 * class does no arithmetic. Its only logic is IsGestern and the Details text, which combines the
 * presence and absence labels with the weekend, holiday and payout flags and the shared next-day
 * suffix.
 */
using Evrolor.Common;
using System;
using System.Linq;
using System.Text;

namespace Evrolor.Zeiterfassung.Data
{
    public class ZeitbuchungTag
    {
        /// <summary>
        /// This value is static, so one value is shared by every row. It starts empty and is
        /// appended to Details when IsPauseInNextDay is set.
        /// </summary>
        public static string NextDayString { get; set; } = "";

        /// <summary>
        /// Builds a display row. All values arrive as preformatted strings, and KW is turned into
        /// one. DateTag, Tagesdiff, Tagessaldo, Wochensumme, IsMinusWochensaldo, IsPauseInNextDay
        /// and IsAusGezahlt keep their defaults.
        /// </summary>
        public ZeitbuchungTag(string Tag, string Von, string Bis, string Dauer,
           bool IsPause, bool IsKorrektur, string Kommentar, string Soll, string Tagesarbeitszeit,
           string AutomPausenabzug,
           bool IsWochenende, bool IsFeiertag, bool IsAnwesenheit, string Anwesenheit, bool IsAbwesenheit,
            string Abwesenheit, bool IsWochensumme, int KW,
            string WochenSoll, string WochenDiff,
           bool IsMinusTagessaldo = false)
        {
            this.Tag = Tag;
            this.Von = Von;
            this.Bis = Bis;
            this.Dauer = Dauer;
            this.IsPause = IsPause;
            this.IsKorrektur = IsKorrektur;
            this.Kommentar = Kommentar;
            this.Soll = Soll;
            this.Tagesarbeitszeit = Tagesarbeitszeit;
            this.AutomPausenabzug = AutomPausenabzug;
            this.IsWochenende = IsWochenende;
            this.IsFeiertag = IsFeiertag;
            this.IsAnwesenheit = IsAnwesenheit;
            this.Anwesenheit = Anwesenheit;
            this.IsAbwesenheit = IsAbwesenheit;
            this.Abwesenheit = Abwesenheit;
            this.IsMinusTagessaldo = IsMinusTagessaldo;
            this.IsWochensumme = IsWochensumme;
            this.KW = KW.ToString();
            this.WochenSoll = WochenSoll;
            this.WochenDiff = WochenDiff;

        }

        /// <summary>
        /// Leaves every field at its default, including the null strings that Details cannot
        /// handle.
        /// </summary>
        public ZeitbuchungTag()
        {
        }

        public bool IsPauseInNextDay { get; set; }
        public DateTime DateTag { get; set; }
        public string Tag { get; set; }
        public string Von { get; set; }
        public string Bis { get; set; }
        public string Dauer { get; set; }
        public bool IsPause { get; set; }
        public bool IsKorrektur { get; set; }
        public string Kommentar { get; set; }
        public string KorrekturKommentar { get; set; }

        public string Soll { get; set; }
        public string AutomPausenabzug { get; set; }
        public string Tagesarbeitszeit { get; set; }
        public string Tagesdiff { get; set; }
        public string Tagessaldo { get; set; }
        public bool IsMinusTagessaldo { get; set; }
        public bool IsWochenende { get; set; }
        public bool IsFeiertag { get; set; }

        public bool IsAnwesenheit { get; set; }
        public string Anwesenheit { get; set; }
        public bool IsAbwesenheit { get; set; }
        public string Abwesenheit { get; set; }

        public bool IsAusGezahlt { get; set; }

        public bool IsGestern
        {
            get
            {
                // The comparison is exact. A DateTag whose time part differs from the value
                // DateTimeUtil.GetStartOfDay gives, moved back one day, does not count as
                // yesterday.
                if (this.DateTag == DateTimeUtil.GetStartOfDay(DateTime.Now).AddDays(-1))
                    return true;
                return false;
            }
        }
        /// <summary>
        /// Both Abwesenheit and Anwesenheit must be non-null, because their Length is read.
        /// </summary>
        public string Details
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                if (this.Abwesenheit.Length > 0)
                {
                    // On a holiday or a paid-out day, the presence text comes first when it is a
                    // holiday. The absence text follows when the day is paid out, on a new line if
                    // both apply.
                    if (IsFeiertag || IsAusGezahlt)
                    {
                        if (IsFeiertag)
                            sb.Append(Anwesenheit);

                        if (IsAusGezahlt)
                        {
                            if (IsFeiertag)
                                sb.Append(Environment.NewLine);

                            sb.Append(Abwesenheit);
                        }
                    }
                    else
                    {
                        // Otherwise weekends hide the absence text. Example: absence "A" and
                        // presence "P" give "A, P" on a weekday and just "P" on a weekend.
                        if (!IsWochenende)
                            sb.Append(Abwesenheit);

                        if (this.Anwesenheit.Length > 0)
                        {
                            if (!IsWochenende)
                                sb.Append(", ");
                            sb.Append(Anwesenheit);
                        }
                    }
                }
                else if (this.Anwesenheit.Length > 0)
                    sb.Append(this.Anwesenheit);


                // The suffix is added in every case, even after an empty text.
                if (IsPauseInNextDay)
                    sb.Append(NextDayString);

                return sb.ToString();
            }
        }


        /// <summary>
        /// These fields belong to week-total rows. KW holds the week number as text, because the
        /// constructor converts it.
        /// </summary>
        public bool IsWochensumme { get; set; }
        public string KW { get; set; }
        public string KumTagesDiff { get; set; }
        public string Wochensumme { get; set; }
        public string WochenSoll { get; set; }
        public string WochenDiff { get; set; }
        public bool IsMinusWochensaldo { get; set; }
    }
}
