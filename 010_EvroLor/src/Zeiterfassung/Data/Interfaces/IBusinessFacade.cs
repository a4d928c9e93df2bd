/*
 * Declares the operations a time-tracking client calls. Four login routes each return a LoginInfo.
 * The stamping and status methods take that LoginInfo, so the usual order is a login first, then
 * work-day, pause and project stamps. Lookups of time types, projects, stamps in a date range and
 * departments come after that.
 */
using Evrolor.Zeiterfassung.Data.ServiceErrors;
using System;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data.Interfaces
{
    public interface IBusinessFacade
    {
        /// <summary>
        /// isZEWeb defaults to false on the three user logins; LoginAdmin takes only a password and
        /// has no such flag.
        /// </summary>
        LoginInfo LoginWithNTSID(String ntsid, bool isZEWeb = false);
        LoginInfo LoginManual(ManualLoginCredentials namePassword, bool isZEWeb = false);
        LoginInfo LoginDirect(DirectLoginCredentials idPassword, bool isZEWeb = false);
        LoginInfo LoginAdmin(String password);

        void StartProjectTimeStamp(LoginInfo session, TimeTableType timeStampType, TimeTableProject project, long kundeID);   
        /// <summary>
        /// Only the switch takes an explicit timestamp; start and end take none.
        /// </summary>
        void SwitchProjectTimeStamp(LoginInfo session, TimeTableType newTimeStampType, DateTimeOffset timeStamp);
        void EndProjectTimeStamp(LoginInfo session);

        void StartPause(LoginInfo session);
        void EndPause(LoginInfo session);

        void StartWorkDay(LoginInfo session);
        void EndWorkDay(LoginInfo session);

        TimeTableType GetTimeTypeByID(int typeID);

        IEnumerable<TimeTableType> GetTimeTypes();
        IEnumerable<TimeTableType> GetTimeTypesActUser(UInt64 kundeId, UInt64? userId = null);

        IEnumerable<TimeTableProject> GetTimeProjects();
        /// <summary>
        /// A call with no arguments or with only a Kunde resolves to this overload, because the
        /// other one needs a ulong first.
        /// </summary>
        IEnumerable<TimeTableProject> GetTimeProjectsUser(Kunde kunde = null, UInt64? userId = null);
        IEnumerable<TimeTableProject> GetTimeProjectsUser(UInt64 mitarbeiterId, Kunde kunde = null);

        IEnumerable<TimeTableEntry> GetTimeStampsInDayRange(LoginInfo session, DateTimeOffset startDate, DateTimeOffset endDate);
        UserStatus GetCurrentStatus(LoginInfo session);
        /// <summary>
        /// appVisible defaults to 1 when it is left out.
        /// </summary>
        List<Abteilung> ErmittleAbteilungen(int appVisible = 1);
    }
}
