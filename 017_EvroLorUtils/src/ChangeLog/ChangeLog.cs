using System;
using System.Globalization;
using EvroLor.Utils.Data.BL;

namespace EvroLor.Utils.ChangeLog
{
    /// <summary>What kind of data changed.</summary>
    public enum ChangeLogTyp
    {
        Vacation
    }

    /// <summary>Which value changed.</summary>
    public enum ChangeLogProperty
    {
        extraLeave,
        zusatzurlaub,
        SPECIALLEAVE
    }

    /// <summary>Whose data changed (the kind of subID).</summary>
    public enum ChangeLogSubTyp
    {
        Employee,
        User
    }

    /// <summary>The program part that made the change.</summary>
    public enum ChangeLogApp
    {
        UserManagement,
        AbsenceManager
    }

    /// <summary>One recorded change of a value: who changed what, from which machine, old and new value.</summary>
    public class ChangeLog
    {
        public ChangeLog(ChangeLogTyp typ, ChangeLogProperty property, object newValue, ulong changerUserId, string machineName,
            string info, ChangeLogSubTyp subTyp, ulong subId, ChangeLogApp app, string comment = "")
        {
            Typ = typ;
            Property = property;
            NewValue = newValue;
            ChangerUserId = changerUserId;
            MachineName = machineName;
            Info = info;
            SubTyp = subTyp;
            SubId = subId;
            App = app;
            Comment = comment;
            ChangeDate = DateTime.Now;
        }

        public ChangeLogTyp Typ { get; }
        public ChangeLogProperty Property { get; }
        public object OldValue { get; set; }
        public object NewValue { get; }
        public ulong ChangerUserId { get; }
        public string MachineName { get; }
        public string Info { get; }
        public ChangeLogSubTyp SubTyp { get; }
        public ulong SubId { get; }
        public ChangeLogApp App { get; }
        public string Comment { get; }
        public DateTime ChangeDate { get; }
    }

    public static class ChangeLogManager
    {
        /// <summary>
        /// Records the change. The base schema has no change log table, so the change is written
        /// to the application log (level IMPORTANT).
        /// </summary>
        public static void SaveChangeLog(ChangeLog changeLog)
        {
            if (changeLog == null)
                return;

            AppLogManager.Important(string.Format(CultureInfo.InvariantCulture,
                "ChangeLog {0}.{1} of {2} {3} ({4}): {5} -> {6}; by user {7} on {8}, {9}{10}",
                changeLog.Typ, changeLog.Property, changeLog.SubTyp, changeLog.SubId, changeLog.Info,
                changeLog.OldValue, changeLog.NewValue, changeLog.ChangerUserId, changeLog.MachineName, changeLog.App,
                string.IsNullOrEmpty(changeLog.Comment) ? string.Empty : "; " + changeLog.Comment));
        }
    }
}
