/*
 * Converts between the data classes of EvroLor.UserManagement/EvroLor.Utils and the Zeiterfassung
 * data model through extension methods. User, organisational unit, org tree and calendar entry
 * each map into a new Zeiterfassung object. Abteilung maps the other way into a UM
 * OrganisationalUnit. Each call builds a fresh result object and copies values rather than sharing
 * the source object.
 */
using EvroLor.UserManagement;
using EvroLor.Utils;
using System.Collections.Generic;
using System.Linq;
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Zeiterfassung.Database
{
    /// <summary>
    /// Datenklassen aus UM4 in Zeiterfassung konvertieren
    /// </summary>
    public static class AbsenceManagementConversions
    {
        public static Evrolor.Zeiterfassung.Data.User ToZeiterfassungUser(this AbsenceUser umUser)
        {
            // Visible and AppVisible are inverted into IsDeleted and IsHidden. Gender is cast by
            // numeric value, so both enums must keep matching values. A null OrgUnit stays null
            // instead of being converted.
            Evrolor.Zeiterfassung.Data.User result = new Evrolor.Zeiterfassung.Data.User
            {
                ID = (long)umUser.ID,
                FirstName = umUser.FirstName,
                SurName = umUser.SurName,
                OrgUnit = umUser.OrgUnit != null ? umUser.OrgUnit.ToZeiterfassungOrganisationalUnit() : null,
                PersonnelNumber = umUser.PersonalNumber,
                Email = umUser.Email,
                EntryDate = umUser.EntryDate,
                RetirementDate = umUser.RetirementDate,
                IsDeleted = !umUser.Visible,
                IsHidden = !umUser.AppVisible,
                LoginName = umUser.LoginName,
                Gender = (Gender)umUser.Gender,
                IsActive = umUser.IsActive
            };

            return result;
        }
        /// <summary>
        /// Carries only ID and Name; any other members of the source unit are dropped.
        /// </summary>
        public static Evrolor.Zeiterfassung.Data.OrganisationalUnit ToZeiterfassungOrganisationalUnit(this EvroLor.UserManagement.OrganisationalUnit umOrgUnit)
        {
            Evrolor.Zeiterfassung.Data.OrganisationalUnit result = new Evrolor.Zeiterfassung.Data.OrganisationalUnit
            {
                ID = umOrgUnit.ID,
                Name = umOrgUnit.Name
            };

            return result;
        }
        /// <summary>
        /// Converts a whole subtree depth-first. ParentID and TreeLevel are copied from the source
        /// rather than recomputed, so they stay consistent only if the source tree is.
        /// </summary>
        public static TreeOrganisationalUnit ToZeiterfassungTreeOrganisationalUnit(this EvroLor.Utils.TreeOrgUnit umOrgUnit)
        {
            TreeOrganisationalUnit result = new TreeOrganisationalUnit
            {
                ID = umOrgUnit.ID,
                Name = umOrgUnit.Name,
                ParentID = umOrgUnit.TreeParentID,
                TreeLevel = umOrgUnit.TreeLevel
            };
            // Each child is converted by this same method, so grandchildren end up nested under
            // their own parent's DirectChildren.
            result.DirectChildren.AddRange(umOrgUnit.DirectSubUnits.Select(tu => tu.ToZeiterfassungTreeOrganisationalUnit()));
            return result;
        }
        /// <summary>
        /// This is the reverse direction: an Abteilung becomes a UM OrganisationalUnit, with
        /// Bezeichnung used as Name.
        /// </summary>
        public static EvroLor.UserManagement.OrganisationalUnit GetOrganisationalUnit(this Abteilung abteilung)
        {
            EvroLor.UserManagement.OrganisationalUnit result = new EvroLor.UserManagement.OrganisationalUnit();
            result.ID = abteilung.ID;
            result.Name = abteilung.Bezeichnung;
            return result;
        }        
        /// <summary>
        /// An entry counts as work time when its type is not an absence, or when it is the absence
        /// class "ABSENCE_MIT_SOLLZEIT". For example, a SICKNESS absence gives false, while an
        /// ABSENCE_MIT_SOLLZEIT absence gives true.
        /// </summary>
        public static TimeTableDayEvent ToZeiterfassungEvent(this CalendarEntry calendarEntry)
        {
            TimeTableDayEvent result = new TimeTableDayEvent
            {
                Caption = calendarEntry.DisplayText,                 
                IsWorkTime = !calendarEntry.Type.IsAbsence || calendarEntry.Type.CalClass == "ABSENCE_MIT_SOLLZEIT",
                ForeColor = calendarEntry.Type.ForeColor,
                BackColor = calendarEntry.Type.BackColor,
                Comment = calendarEntry.Comment,
            };

            // Overtime types are placed by exact start and end time. The day-part and CalClass
            // switches below are then skipped, and the class is fixed to ZE_MOD_ABSENCE_TIME.
            if (calendarEntry.Type.IsOvertime)
            {
                result.TimeType = EventTimeTypes.TIME;
                result.StartTime = (System.DateTimeOffset)calendarEntry.EntryStart;
                result.EndTime = (System.DateTimeOffset)calendarEntry.EntryEnd;
                result.Class = EventClass.ZE_MOD_ABSENCE_TIME;
            }
            else
            {
                // An EntryDayTime ID other than the three listed leaves TimeType at its default
                // value.
                switch (calendarEntry.EntryDayTime.ID)
                {
                    case "ALL_DAY":
                        result.TimeType = EventTimeTypes.FULL_DAY;
                        break;
                    case "MORNING":
                        result.TimeType = EventTimeTypes.MORNING;
                        break;
                    case "AFTERNOON":
                        result.TimeType = EventTimeTypes.AFTERNOON;
                        break;
                }

                // Any CalClass not listed falls back to EventClass.OTHER.
                switch (calendarEntry.Type.CalClass)
                {
                    case "LEAVESUB_ABSENCE":
                        result.Class = EventClass.HOLIDAY_ABSENCE;
                        break;
                    case "LEAVEMOD_PRESENCE":
                        result.Class = EventClass.HOLIDYMOD_PRESENCE;
                        break;
                    case "SICKNESS":
                        result.Class = EventClass.SICK_ABSENCE;
                        break;
                    case "ZE_MOD_ABSENCE_DAYS":
                        result.Class = EventClass.ZE_MOD_ABSENCE_DAYS;
                        break;
                    case "ZE_MOD_ABSENCE_TIME":
                        result.Class = EventClass.ZE_MOD_ABSENCE_TIME;
                        break;
                    case "ABSENCE_MIT_SOLLZEIT":
                        result.Class = EventClass.SOLLZEIT_MOD_ABSENCE_TIME;
                        // Only this class carries the type's SollZeit into the event.
                        result.SollZeit = calendarEntry.Type.SollZeit;
                        break;
                    default:
                        result.Class = EventClass.OTHER;
                        break;
                }
            }

            return result;

        }
    }
}
