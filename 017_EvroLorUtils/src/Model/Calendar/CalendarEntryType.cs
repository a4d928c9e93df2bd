using System;
using System.Collections.Generic;
using System.Linq;

namespace EvroLor.Utils
{
    /// <summary>
    /// A kind of calendar entry (a row of CalendarEntryType). CalClass is its class ID
    /// (LEAVESUB_ABSENCE, OVERTIME_TAKEN, ZE_MOD_ABSENCE_DAYS ...), which the Is... properties read.
    /// </summary>
    [Serializable]
    public class CalendarEntryType
    {
        public CalendarEntryType()
        {
        }

        /// <summary>Takes the columns in the order the readers pass them; colours are ARGB values.</summary>
        public CalendarEntryType(int id, string absName, bool isAbsence, bool? visible, bool planMode, bool multipleApproval,
            bool fullAssistantRights, bool outOfOfficeMail, bool doExchangeEntry, decimal chargeValue, int foreColor,
            int backColor, string calClass, string dayTypeX, decimal dayValue, decimal hourValue)
        {
            ID = id;
            AbsName = absName;
            IsAbsence = isAbsence;
            Visible = visible;
            PlanMode = planMode;
            MultipleApproval = multipleApproval;
            FullAssistantRights = fullAssistantRights;
            OutOfOfficeMail = outOfOfficeMail;
            DoExchangeEntry = doExchangeEntry;
            ChargeValue = chargeValue;
            ForeColor = foreColor;
            BackColor = backColor;
            CalClass = calClass;
            DayTypeX = dayTypeX;
            DayValue = dayValue;
            HourValue = hourValue;
        }

        public int ID { get; set; }
        public string AbsName { get; set; } = string.Empty;
        public string ShortName { get; set; } = string.Empty;
        public string CalClass { get; set; } = string.Empty;
        public string ClassLabel { get; set; } = string.Empty;
        public bool IsAbsence { get; set; }
        public bool? Visible { get; set; }
        public bool VisibleInApp { get; set; } = true;
        public bool PlanMode { get; set; }
        public bool MultipleApproval { get; set; }
        public bool FullAssistantRights { get; set; }
        public bool OutOfOfficeMail { get; set; }
        public bool DoExchangeEntry { get; set; }
        public bool SendEmail { get; set; }

        /// <summary>Share of a day charged to the leave account per day of the entry.</summary>
        public decimal ChargeValue { get; set; }

        public int ForeColor { get; set; }
        public int BackColor { get; set; }

        /// <summary>Day type ID (calendarEntryDayTypeID).</summary>
        public string DayTypeX { get; set; } = string.Empty;

        public decimal DayValue { get; set; }
        public decimal HourValue { get; set; }
        public bool IsCustom { get; set; } = true;
        public bool RequestMode { get; set; }
        public bool ApprovalRequired { get; set; }
        public bool IgnoreVisibleALTA { get; set; }
        public int SortingNumber { get; set; } = -2;
        public int prioritaet { get; set; }
        public DeputyTypesOfActivation DeputyActivation { get; set; } = DeputyTypesOfActivation.Optional;

        /// <summary>Deputies are activated for the type: its DeputyActivation, as the readers fill it, is not NONE.</summary>
        public bool IsStellvertreterAktiviert
        {
            get { return DeputyActivation != DeputyTypesOfActivation.NONE; }
        }

        /// <summary>Status a new entry of this type gets.</summary>
        public CalendarEntryChange DefaultStatus { get; set; }

        public bool IsDeleted { get; set; }

        /// <summary>The user stays available (e.g. reachable) while an entry of this type runs.</summary>
        public bool istVerfuegbar { get; set; }

        public bool IsCommentVisible { get; set; } = true;

        /// <summary>Target work time an entry of this type credits per day; null without one.</summary>
        public TimeSpan? SollZeit { get; set; }

        public bool LimitPossible { get; set; }
        public decimal? LimitValue { get; set; }
        public int LimitType { get; set; }

        /// <summary>What exceeding the limit does: 0 nothing, 1 warning, 2 error.</summary>
        public int NotificationType { get; set; }

        public decimal? workdayRate { get; set; }
        public decimal? noWorkdayRate { get; set; }

        /// <summary>NotificationType as a warning level: 2 Error, 1 LEVEL_1, otherwise NONE.</summary>
        public EntryCreationWarningLevel NotificationTypeWarningLevel
        {
            get
            {
                switch (NotificationType)
                {
                    case 2:
                        return EntryCreationWarningLevel.Error;
                    case 1:
                        return EntryCreationWarningLevel.LEVEL_1;
                    default:
                        return EntryCreationWarningLevel.NONE;
                }
            }
        }

        /// <summary>Overtime made or taken.</summary>
        public bool IsOvertime
        {
            get { return CalClass != null && CalClass.StartsWith("OVERTIME", StringComparison.Ordinal); }
        }

        /// <summary>Absence days booked against the time tracking account.</summary>
        public bool IsZeAbsenceDays
        {
            get { return CalClass == "ZE_MOD_ABSENCE_DAYS"; }
        }

        /// <summary>Overtime paid out.</summary>
        public bool IstAusZahlung
        {
            get { return CalClass == "ZE_MOD_AUSZAHLUNG"; }
        }

        /// <summary>Overtime credited.</summary>
        public bool IstGutSchrift
        {
            get { return CalClass == "ZE_GUT_SCHRIFT"; }
        }

        /// <summary>Overtime reduced.</summary>
        public bool IstReduzierung
        {
            get { return CalClass == "ZE_REDUZIERUNG"; }
        }

        /// <summary>Surcharges converted or paid (ZUSCHLAGE_...).</summary>
        public bool IstZuschlageEntry
        {
            get { return CalClass != null && CalClass.StartsWith("ZUSCHLAGE_", StringComparison.Ordinal); }
        }

        /// <summary>Sickness.</summary>
        public bool IsSickness
        {
            get { return CalClass == "SICKNESS"; }
        }

        /// <summary>Leave or a leave-like presence (LEAVESUB_ABSENCE, LEAVEMOD_PRESENCE).</summary>
        public bool IsLikeVacation
        {
            get { return CalClass == "LEAVESUB_ABSENCE" || CalClass == "LEAVEMOD_PRESENCE"; }
        }

        /// <summary>Set on entries the viewer may not see in detail; they are shown as plain absence or presence.</summary>
        public bool IsRestrictedByAuthorization { get; set; }

        /// <summary>Taxed surcharges converted into time.</summary>
        public bool IstZuschlageTaxConvert
        {
            get { return CalClass == "ZUSCHLAGE_TAX_CONV"; }
        }

        /// <summary>Tax-free surcharges converted into time.</summary>
        public bool IstZuschlageTaxFreeConvert
        {
            get { return CalClass == "ZUSCHLAGE_FREE_CONV"; }
        }

        /// <summary>Taxed surcharges paid out.</summary>
        public bool IstZuschlageTaxAuszahlung
        {
            get { return CalClass == "ZUSCHLAGE_TAX_AUS"; }
        }

        /// <summary>Tax-free surcharges paid out.</summary>
        public bool IstZuschlageTaxFreeAuszahlung
        {
            get { return CalClass == "ZUSCHLAGE_FREE_AUS"; }
        }

        /// <summary>Marks the user absent or present (absence types and LEAVEMOD_PRESENCE).</summary>
        public bool IsAn_AbWesenEntry
        {
            get { return IsAbsence || CalClass == "LEAVEMOD_PRESENCE"; }
        }

        /// <summary>Entries of colleagues excluded from absence at the same time count only for absence types.</summary>
        public bool IsExclusionRelevant
        {
            get { return IsAbsence; }
        }

        /// <summary>
        /// The user counts as present: the type is no absence, or it is one marked istVerfuegbar
        /// and ignoreVerfuegbar is False.
        /// </summary>
        public bool IsPresenceAndVerfuegbar(bool ignoreVerfuegbar)
        {
            return !IsAbsence || (!ignoreVerfuegbar && istVerfuegbar);
        }

        public override string ToString()
        {
            return AbsName;
        }
    }

    [Serializable]
    public class CalendarEntryTypeList : List<CalendarEntryType>
    {
    }

    /// <summary>How a type asks for deputies (deputyActivation column; 2 when null).</summary>
    public enum DeputyTypesOfActivation
    {
        NONE = 0,
        Optional = 2
    }

    /// <summary>Per user and type: whether an entry needs a deputy and an approval.</summary>
    [Serializable]
    public class CalendarEntryTypeApprovalSetting
    {
        public EvroLor.UserManagement.User Usr { get; set; }
        public CalendarEntryType CalEntryType { get; set; }
        public bool NeedsDeputy { get; set; }
        public bool NeedsApproval { get; set; }
    }

    [Serializable]
    public class CalendarEntryTypeApprovalSettingList : List<CalendarEntryTypeApprovalSetting>
    {
        /// <summary>
        /// The setting for this type decides; a type without a setting needs approval when the
        /// type itself requires it.
        /// </summary>
        public bool NeedsApproval(CalendarEntryType type)
        {
            if (type == null)
                return false;
            var setting = this.FirstOrDefault(s => s.CalEntryType != null && s.CalEntryType.ID == type.ID);
            return setting != null ? setting.NeedsApproval : type.ApprovalRequired;
        }
    }
}
