using System;

namespace EvroLor.Utils
{
    /// <summary>When a sync service job runs.</summary>
    public class IntervalObject
    {
        public SyncService.Interval Interval { get; set; }

        /// <summary>
        /// The next run: a one-time job runs at once (now). afterNow is not needed for one-time jobs.
        /// </summary>
        public DateTime GetNexttermin(bool afterNow)
        {
            switch (Interval)
            {
                case SyncService.Interval.OneTime:
                default:
                    return DateTime.Now;
            }
        }
    }
}

namespace EvroLor.Utils.SyncService
{
    /// <summary>A job for the sync service, e.g. setting a user's out-of-office state for an entry.</summary>
    public class SyncServiceJob
    {
        public ulong UserId { get; set; }
        public string Name { get; set; }
        public SyncServiceJobs JobTyp { get; set; }
        public IntervalObject IntervalDaten { get; set; }
        public int ContextTyp { get; set; }
        public DateTime NextTermin { get; set; }
        public JobStatus Status { get; set; }
    }

    public enum SyncServiceJobs
    {
        SetOutOfOfficeOfMitarbeiter
    }

    public enum Interval
    {
        OneTime
    }

    public enum JobStatus
    {
        /// <summary>Created by the program, run by the service on its own.</summary>
        Auto
    }
}
