/*
 * Reads projects, unassigned employees and the projects available for time booking from ProjektDB.
 * Each call is passed straight through, except for the default user and the mapping noted below.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Logic.Service
{
  public class ProjektService
  {
    public static List<Projekt> ErmittleNichtZugeordneteProjekte(Kunde kunde)
    {
      return ProjektDB.ErmittleNichtZugeordneteProjekte(kunde);
    }

    public static List<Projekt> ErmittleAlleProjekte()
    {
      return ProjektDB.ErmittleAlleProjekte();
    }

    public static List<Mitarbeiter> ErmittleNichtZugeordneteMitarbeiter(Projekt projekt)
    {
      return ProjektDB.ErmittleNichtZugeordneteMitarbeiter(projekt);
    }

    /// <summary>
    /// When no userId is given, the logged-in employee from LoginDB is used, so callers can omit it
    /// to get their own projects.
    /// </summary>
    public static IEnumerable<TimeTableProject> GetTimeProjects4ActUser(Kunde kunde, ulong? userId = null)
    {

      if (userId == null)
        userId = LoginDB.ErmittleEingeloggtenMitarbeiter().ID;

      return ProjektDB.GetTimeProjects4ActUser(kunde, userId.Value);
    }

    public static IEnumerable<TimeTableProject> GetTimeProjects4User(Kunde kunde, ulong mitarbeiterId)
    {
      
      return ProjektDB.GetTimeProjects4User(kunde, mitarbeiterId);
    }

    public static Projekt ErmittleProjekt(int projektId)
    {
      return ProjektDB.GetProjekt(projektId);
    }

    /// <summary>
    /// Loads the project and copies only its Id, Bezeichnung and Aktiv into a new TimeTableProject
    /// as ID, Name and IsEnabled.
    /// </summary>
    public static TimeTableProject ErmittleTimeTableProjekt(int projektId)
    {
      var projekt = ProjektDB.GetProjekt(projektId);
      return new TimeTableProject()
      {
        ID = projekt.Id,
        Name = projekt.Bezeichnung,
        IsEnabled = projekt.Aktiv
      };
    }
  }
}
