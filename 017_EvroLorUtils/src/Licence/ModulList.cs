namespace EvroLor.Utils.Licence
{
    /// <summary>
    /// The optional modules a caller asks the licence about (License.IsModulAktiviert). A module
    /// is active only when the licence text holds an entry for it (see License) and both that
    /// entry and the base entry are still valid. Modules for which the licence text knows no
    /// marker are never active.
    /// </summary>
    public enum ModulList
    {
        /// <summary>Staff strength: the "=Personnel=" entry.</summary>
        Personal,
        /// <summary>Reminders: the "=Reminder=" entry.</summary>
        Reminder,
        /// <summary>The qualification coverage of absences (mails of AbsenceManager): the "=Qualifications=" entry.</summary>
        AttendanceManagement,
        /// <summary>Shift planning; the licence text has no marker for it.</summary>
        Schichten,
        /// <summary>Time tracking projects; the licence text has no marker for it.</summary>
        Projects,
        /// <summary>Time tracking activity types; the licence text has no marker for it.</summary>
        Types,
        /// <summary>Attendance board; the licence text has no marker for it.</summary>
        Anwesenheit,
        /// <summary>Surcharges; the licence text has no marker for it.</summary>
        Zuschlaege,
        /// <summary>Net working time correction; the licence text has no marker for it.</summary>
        NettoArbeitsZeit,
        /// <summary>Historical working times; the licence text has no marker for it.</summary>
        HistorischeArbeitszeiten
    }

    /// <summary>
    /// The products: keine is the base licence entry, Zeiterfassung the time registration entry.
    /// </summary>
    public enum ProduktList
    {
        keine = 0,
        Zeiterfassung = 1
    }
}
