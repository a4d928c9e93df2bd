/*
 * Lists the employees assigned to a project and assigns or removes employees through
 * ProjektMitarbeiterDB. Each assignment change is followed by one sync call per affected employee.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using EvroLor.UserManagement;
using User = EvroLor.UserManagement.User;
using EvroLor.Utils.Data.BL;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Logic.Service
{
  public class ProjektMitarbeiterService
  {
    public static List<Mitarbeiter> ErmittleZugeordneteMitarbeiter(Projekt projekt)
    {
      return ProjektMitarbeiterDB.ErmittleZugeordneteMitarbeiter(projekt);
    }

    /// <summary>
    /// The database result is returned unchanged. The sync call runs for every listed employee with
    /// the logged-in user's ID, whatever that result was.
    /// </summary>
    public static bool MitarbeiterProjektZuordnen(Projekt projekt, List<Mitarbeiter> mitarbeiterZuordnen)
    {
      var back = ProjektMitarbeiterDB.MitarbeiterProjektZuordnen(projekt, mitarbeiterZuordnen);
      foreach (Mitarbeiter maT in mitarbeiterZuordnen)
      {
        SyncManager.UpdateZEProjektZuweisung(maT.ID, SingletoneUM4.Instance.am.LoggedUser.ID);
      }

      return back;
    }
    /// <summary>
    /// Same order as assignment: first the database change, then one sync call per employee.
    /// </summary>
    public static bool MitarbeiterProjektNichtZuordnen(Projekt projekt, List<Mitarbeiter> mitarbeiterNichtZuordnen)
    {
      var back = ProjektMitarbeiterDB.MitarbeiterProjektNichtZuordnen(projekt, mitarbeiterNichtZuordnen);
      foreach (Mitarbeiter maT in mitarbeiterNichtZuordnen)
      {
        SyncManager.UpdateZEProjektZuweisung(maT.ID, SingletoneUM4.Instance.am.LoggedUser.ID);
      }

      return back;
    }
  }
}
