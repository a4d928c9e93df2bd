using System;
using System.Collections.Generic;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// Extra notification: the user is told (by mail with SendMail) when an entry of the type in
    /// the unit reaches the status (a calendarEntryChangeTypeID).
    /// </summary>
    [Serializable]
    public class ExtendedNotificationRule
    {
        public User User { get; set; }
        public OrganisationalUnit OrgUnit { get; set; }
        public CalendarEntryType Type { get; set; }
        public string Status { get; set; }
        public bool SendMail { get; set; }
        public bool IsEnabled { get; set; }
    }

    [Serializable]
    public class ExtendedNotificationRuleList : List<ExtendedNotificationRule>
    {
    }

    /// <summary>
    /// An entry whose leave deduction changes on a recalculation, shown for review with the
    /// old and the new deduction.
    /// </summary>
    [Serializable]
    public class ReviewEntry
    {
        public ulong ID { get; set; }
        public CalendarEntry CalEntry { get; set; }
        public DateTime Start { get; set; }
        public DateTime Ende { get; set; }

        /// <summary>The user's name, surname first.</summary>
        public string Mitarbeiter { get; set; }

        public decimal UrlaubsabzugAlt { get; set; }
        public decimal UrlaubsabzugNeu { get; set; }
        public string Status { get; set; }
        public bool FuerNeuberechnungSelektiert { get; set; }
    }

    /// <summary>An entry to be created for a user.</summary>
    [Serializable]
    public class CalendarEntryCreationRequest
    {
        public CalendarEntry CreationEntry { get; set; }
    }
}
