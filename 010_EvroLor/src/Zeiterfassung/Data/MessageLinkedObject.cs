/*
 * Describes what a message points at: nothing, a stamp action, a stamp with an issue, or a user's
 * day with an issue. The factory methods build each kind. DBID, DBFlags and LinkedDate flatten a
 * link into an id, a flags integer and a date for storage, and ForDBData rebuilds a link from
 * those same values. The Type property decides which fields are meaningful.
 */
using EvroLor.Utils.Data.BL;
using System;

namespace Evrolor.Zeiterfassung.Data
{

    public class MessageLinkedObject
    {
        /// <summary>
        /// The constructor is private, so every instance comes from one of the static factories and
        /// starts with a matching Type.
        /// </summary>
        private MessageLinkedObject()
        {
        }

        public MessageLinkedObjectType Type { get; set; }

        public long? UserID { get; set; }

        public long? TimeStampID { get; set; }

        public TimeTableDayIssue DayIssue { get; set; }

        public DateTimeOffset? LinkedDate { get; set; }

        public TimeTableIssue StampIssue { get; set; }

        public long? StampActionID { get; set; }

        /// <summary>
        /// Id written to the database for this link. User and DayIssue both store UserID,
        /// StampAction stores StampActionID, StampIssue stores TimeStampID, and None stores null.
        /// </summary>
        public long? DBID
        {
            get
            {
                switch (Type)
                {
                    case MessageLinkedObjectType.User:
                        return UserID;
                    case MessageLinkedObjectType.DayIssue:
                        return UserID;
                    case MessageLinkedObjectType.StampAction:
                        return StampActionID;
                    case MessageLinkedObjectType.StampIssue:
                        return TimeStampID;
                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// The issue enum is stored as its integer value, and only the two issue kinds carry flags.
        /// Example: ForIssueWithStamp(issue, 42) yields DBID 42 and DBFlags (int)issue. ForDBData
        /// reads those values back to the same link.
        /// </summary>
        public int? DBFlags
        {
            get
            {
                switch (Type)
                {
                    case MessageLinkedObjectType.StampIssue:
                        return (int)StampIssue;
                    case MessageLinkedObjectType.DayIssue:
                        return (int)DayIssue;
                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// A link of type None: DBID and DBFlags are both null.
        /// </summary>
        public static MessageLinkedObject Empty()
        {
            return new MessageLinkedObject()
            {
                Type = MessageLinkedObjectType.None,
            };
        }

        public static MessageLinkedObject ForAction(long actionID)
        {
            return new MessageLinkedObject()
            {
                Type = MessageLinkedObjectType.StampAction,
                StampActionID = actionID
            };
        }

        public static MessageLinkedObject ForIssueWithStamp(TimeTableIssue issue, long timeStampID)
        {
            return new MessageLinkedObject()
            {
                Type = MessageLinkedObjectType.StampIssue,
                StampIssue = issue,
                TimeStampID = timeStampID
            };
        }

        /// <param name="userID">the user whose day it is, stored as the link's id (DBID)</param>
        public static MessageLinkedObject ForIssueWithDay(TimeTableDayIssue issue, DateTimeOffset date, long? userID = null)
        {
            return new MessageLinkedObject()
            {
                Type = MessageLinkedObjectType.DayIssue,
                DayIssue = issue,
                LinkedDate = date,
                UserID = userID
            };
        }

        /// <summary>
        /// Rebuilds a link from stored columns and reverses the DBID/DBFlags/LinkedDate mapping.
        /// The int-to-enum casts do not validate, so any integer in dbFlags becomes an issue value.
        /// </summary>
        public static MessageLinkedObject ForDBData(int dbType, long? dbID, DateTimeOffset? dbDate, int? dbFlags)
        {
            switch ((MessageLinkedObjectType)dbType)
            {
                case MessageLinkedObjectType.None:
                    return Empty();
                case MessageLinkedObjectType.StampAction:
                    // When a required column is null, the result falls back to an empty link and
                    // no error is raised.
                    if (dbID != null)
                    {
                        return ForAction(dbID.Value);
                    }
                    else
                    {
                        return Empty();
                    }
                case MessageLinkedObjectType.StampIssue:
                    // A stamp issue needs both the flags and the stamp id. The date is ignored.
                    if (dbFlags != null && dbID != null)
                    {
                        return ForIssueWithStamp((TimeTableIssue)dbFlags.Value, dbID.Value);
                    }
                    else
                    {
                        return Empty();
                    }

                // A day issue needs flags and a date; dbID is the user whose day it is.
                case MessageLinkedObjectType.DayIssue:
                    // dbID may be null here; it passes through as a null UserID.
                    if (dbFlags != null && dbDate != null)
                    {
                        return ForIssueWithDay((TimeTableDayIssue)dbFlags.Value, dbDate.Value, dbID);
                    }
                    else
                    {
                        return Empty();
                    }
                // Any type value without a case above is logged first and then rejected with
                // ArgumentException.
                default:
                    AppLogManager.Info("DBType is not recognized");
                    throw new ArgumentException("DBType is not recognized");
            }
        }
    }
}
