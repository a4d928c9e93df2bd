namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// The kind of object a setting, group membership or comment belongs to. The id is what the
    /// tables store in their kontextTypID column: 2 for an employee (Gruppe_Kontext rows of users
    /// are read with kontextTypId 2) and 3 for a department (TimeSetting rows of an org unit are
    /// read with context type 3).
    /// </summary>
    public sealed class KontextTyp
    {
        public static readonly KontextTyp Null = new KontextTyp(0, "Null");
        public static readonly KontextTyp Global = new KontextTyp(1, "Global");
        public static readonly KontextTyp Mitarbeiter = new KontextTyp(2, "Mitarbeiter");
        public static readonly KontextTyp Abteilung = new KontextTyp(3, "Abteilung");
        public static readonly KontextTyp Zeitprofil = new KontextTyp(4, "Zeitprofil");
        public static readonly KontextTyp KurzPausen = new KontextTyp(5, "KurzPausen");

        private readonly string _name;

        private KontextTyp(int id, string name)
        {
            this.id = id;
            _name = name;
        }

        public readonly int id;

        public bool IsNull() { return this == Null; }
        public bool IsGlobal() { return this == Global; }
        public bool IsMitarbeiter() { return this == Mitarbeiter; }
        public bool IsAbteilung() { return this == Abteilung; }
        public bool IsZeitprofil() { return this == Zeitprofil; }

        public override string ToString()
        {
            return _name;
        }
    }
}
