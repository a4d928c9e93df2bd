using System;
using System.Collections.Generic;

namespace EvroLor.Utils.Licence
{
    /// <summary>
    /// One entry of the licence text. A new entry carries the demo defaults: type "Demolizenz",
    /// 25 active users, no permanent validity and the limit 2015-02-28, which has passed.
    /// </summary>
    public class LicenseModule
    {
        public const string DemoLicenseType = "Demolizenz";

        /// <summary>The marker of the entry in the licence text, e.g. "=Zeiterf=".</summary>
        public string Product { get; set; } = License.BaseMarker;
        public string LicenseType { get; set; } = DemoLicenseType;
        public bool Standalone { get; set; }
        public int ActiveUsers { get; set; } = 25;
        public bool ValidityAlways { get; set; }
        public DateTime ValidityLimit { get; set; } = new DateTime(2015, 2, 28);

        /// <summary>
        /// Valid when permanent, or up to the start of the limit day (the limit is compared as its
        /// date, as AbsenceManager.LoadModules does).
        /// </summary>
        public bool IsValid()
        {
            return ValidityAlways || DateTime.Now <= ValidityLimit.Date;
        }
    }

    public class LicenseModuleList : List<LicenseModule>
    {
        /// <summary>The first entry with this marker, or null.</summary>
        public LicenseModule GetLicense(string product)
        {
            return Find(m => m.Product == product);
        }
    }
}
