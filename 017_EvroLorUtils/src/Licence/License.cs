using System;
using System.Collections.Generic;
using System.IO;

namespace EvroLor.Utils.Licence
{
    /// <summary>
    /// The licence read from the database: the organisation name and the licensed entries.
    /// The licence text is parsed exactly as AbsenceManager's LicDetails parses it (same markers,
    /// same tag order, Boolean.Parse and culture-dependent date parsing). Without a licence text
    /// the licence holds one entry with the demo defaults (see LicenseModule), whose limit has
    /// passed, so the base entry is expired and no module is active.
    /// </summary>
    public class License
    {
        public const string BaseMarker = "=UrlaubsManager4=";
        private const string BaseMarkerV5 = "=UrlaubsManager5=";
        private const string TimeRegistrationMarker = "=Zeiterf=";
        private const string TimeRegistrationBundleMarker = "=Zeiterfassung=";
        private const string PersonnelMarker = "=Personnel=";
        private const string WebModuleMarker = "=WebModule=";
        private const string ReminderMarker = "=Reminder=";
        private const string QualificationsMarker = "=Qualifications=";
        private const string AddOnType = "Zusatzmodul";

        public string OrgName { get; set; } = "DEMO";

        public LicenseModuleList Modules { get; } = new LicenseModuleList();

        /// <summary>The demo licence: one entry with the demo defaults.</summary>
        public License()
        {
            Modules.Add(new LicenseModule());
        }

        /// <summary>
        /// Parses a decrypted licence text. Null or empty text gives the demo licence. Reading
        /// stops at the first empty line. A malformed text throws (the manager then falls back to
        /// the demo licence).
        /// </summary>
        public License(string licenceText)
        {
            if (string.IsNullOrEmpty(licenceText))
            {
                Modules.Add(new LicenseModule());
                return;
            }

            var lines = new List<string>();
            using (var reader = new StringReader(licenceText))
            {
                string line = reader.ReadLine();
                while (line != null && line != string.Empty)
                {
                    lines.Add(line);
                    line = reader.ReadLine();
                }
            }

            for (int i = 0; i < lines.Count; i++)
            {
                switch (lines[i])
                {
                    case BaseMarkerV5:
                        // One default entry; the rest of the text is not read.
                        Modules.Add(new LicenseModule());
                        return;

                    case TimeRegistrationBundleMarker:
                        {
                            // A default base entry and the time registration add-on; the four
                            // lines after the marker are skipped before the validity tags.
                            Modules.Add(new LicenseModule());
                            var module = new LicenseModule { Product = TimeRegistrationMarker, LicenseType = AddOnType };
                            int j = i + 1 + 4;
                            ReadValidity(lines, ref j, module, "#ZeiterfValidityAlways#", "#ZeiterfValidityLimit#");
                            Modules.Add(module);
                            break;
                        }

                    case BaseMarker:
                        {
                            var module = new LicenseModule { Product = lines[i] };
                            int j = i + 1;
                            if (lines[j] == "#OrgName#")
                            {
                                OrgName = lines[j + 1];
                                j += 2;
                            }
                            if (lines[j] == "#LicenseType#")
                            {
                                module.LicenseType = lines[j + 1];
                                j += 2;
                            }
                            if (lines[j] == "#Standalone#")
                            {
                                module.Standalone = bool.Parse(lines[j + 1]);
                                j += 2;
                            }
                            if (lines[j] == "#ActiveUsers#")
                            {
                                module.ActiveUsers = int.Parse(lines[j + 1]);
                                j += 2;
                            }
                            // An older licence version carries passive users; they are skipped.
                            if (lines[j] == "#PasiveUsers#")
                                j += 2;
                            ReadValidity(lines, ref j, module, "#UM4ValidityAlways#", "#UM4ValidityLimit#");
                            Modules.Add(module);
                            break;
                        }

                    case PersonnelMarker:
                        AddFlaggedModule(lines, i, PersonnelMarker, "#PersonnelValidityAlways#", "#PersonnelValidityLimit#");
                        break;
                    case WebModuleMarker:
                        AddFlaggedModule(lines, i, WebModuleMarker, "#WebModuleValidityAlways#", "#WebModuleValidityLimit#");
                        break;
                    case ReminderMarker:
                        AddFlaggedModule(lines, i, ReminderMarker, "#ReminderValidityAlways#", "#ReminderValidityLimit#");
                        break;
                    case QualificationsMarker:
                        AddFlaggedModule(lines, i, QualificationsMarker, "#QualificationsValidityAlways#", "#QualificationsValidityLimit#");
                        break;
                    case TimeRegistrationMarker:
                        AddFlaggedModule(lines, i, TimeRegistrationMarker, "#ZeiterfValidityAlways#", "#ZeiterfValidityLimit#");
                        break;
                }
            }
        }

        /// <summary>
        /// An add-on entry: the line after the marker says whether it is licensed (False adds
        /// nothing), then the optional validity tags follow.
        /// </summary>
        private void AddFlaggedModule(List<string> lines, int i, string marker, string alwaysTag, string limitTag)
        {
            var module = new LicenseModule { Product = marker, LicenseType = AddOnType };
            int j = i + 1;
            bool licensed = bool.Parse(lines[j]);
            j++;
            if (!licensed)
                return;
            ReadValidity(lines, ref j, module, alwaysTag, limitTag);
            Modules.Add(module);
        }

        private static void ReadValidity(List<string> lines, ref int j, LicenseModule module, string alwaysTag, string limitTag)
        {
            if (lines[j] == alwaysTag)
            {
                module.ValidityAlways = bool.Parse(lines[j + 1]);
                j += 2;
            }
            if (lines[j] == limitTag)
            {
                module.ValidityLimit = DateTime.Parse(lines[j + 1]);
                j += 2;
            }
        }

        #region queries of the callers

        /// <summary>The base entry (the first one with the base marker).</summary>
        private LicenseModule BaseModule
        {
            get { return Modules.GetLicense(BaseMarker); }
        }

        private bool IsBaseValid()
        {
            LicenseModule baseModule = BaseModule;
            return baseModule != null && baseModule.IsValid();
        }

        private static string MarkerOf(ModulList modul)
        {
            switch (modul)
            {
                case ModulList.Personal: return PersonnelMarker;
                case ModulList.Reminder: return ReminderMarker;
                case ModulList.AttendanceManagement: return QualificationsMarker;
                default: return null;
            }
        }

        private LicenseModule ModuleOf(ModulList modul)
        {
            string marker = MarkerOf(modul);
            return marker == null ? null : Modules.GetLicense(marker);
        }

        private LicenseModule ModuleOf(ProduktList produkt)
        {
            return Modules.GetLicense(produkt == ProduktList.Zeiterfassung ? TimeRegistrationMarker : BaseMarker);
        }

        /// <summary>
        /// True when the base entry is valid and the module has its own valid entry.
        /// </summary>
        public bool IsModulAktiviert(ModulList modul)
        {
            if (!IsBaseValid())
                return false;
            LicenseModule module = ModuleOf(modul);
            return module != null && module.IsValid();
        }

        /// <summary>
        /// True when the base entry is valid and the time registration entry is valid.
        /// </summary>
        public bool IsZeiterfassungAktiviert()
        {
            if (!IsBaseValid())
                return false;
            LicenseModule module = ModuleOf(ProduktList.Zeiterfassung);
            return module != null && module.IsValid();
        }

        /// <summary>The licence type of the product's entry; empty when the licence has none.</summary>
        public string GetlicenseType(ProduktList produkt)
        {
            LicenseModule module = ModuleOf(produkt);
            return module == null ? string.Empty : module.LicenseType;
        }

        public bool GetValidityAlways(ModulList modul)
        {
            LicenseModule module = ModuleOf(modul);
            return module != null && module.ValidityAlways;
        }

        public bool GetValidityAlways(ProduktList produkt)
        {
            LicenseModule module = ModuleOf(produkt);
            return module != null && module.ValidityAlways;
        }

        /// <summary>The entry's limit; DateTime.MinValue when the licence has no entry for it.</summary>
        public DateTime GetValidityLimit(ModulList modul)
        {
            LicenseModule module = ModuleOf(modul);
            return module == null ? DateTime.MinValue : module.ValidityLimit;
        }

        public DateTime GetValidityLimit(ProduktList produkt)
        {
            LicenseModule module = ModuleOf(produkt);
            return module == null ? DateTime.MinValue : module.ValidityLimit;
        }

        /// <summary>The licensed active users of the product's entry; 0 without an entry.</summary>
        public int GetActiveUsersCount(ProduktList produkt)
        {
            LicenseModule module = ModuleOf(produkt);
            return module == null ? 0 : module.ActiveUsers;
        }

        #endregion
    }
}
