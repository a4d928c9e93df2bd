/*
 * Reads and changes which article types are assigned to which projects through ProjektTypDB.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using EvroLor.UserManagement;
using User = EvroLor.UserManagement.User;
using EvroLor.Utils.Data.BL;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Logic.Service
{
  public class ProjektTypService
  {
    public static List<Artikel> ErmittleProjekteZugeordneteType(Projekt projekt)
    {
      return ProjektTypDB.ErmittleProjekteZugeordneteType(projekt);
    }

    public static List<Projekt> ErmittleTypeZugeordneteProjekte(Artikel artikel)
    {
      return ProjektTypDB.ErmittleTypeZugeordneteProjekte(artikel);
    }

    /// <summary>
    /// After the database change, a single sync call is made with 0 as the employee argument and
    /// the logged-in user's ID, whatever the database result was. That result is then returned.
    /// </summary>
    public static bool TypeProjekteNichtZuordnen(Projekt projekt, List<Artikel> typenNichtZuordnen)
    {
      var back = ProjektTypDB.TypeProjekteNichtZuordnen(projekt, typenNichtZuordnen);
      SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);
      return back;
    }

    /// <summary>
    /// Same order as removal: first the database change, then the one sync call with 0.
    /// </summary>
    public static bool TypenProjektZuordnen(Projekt projekt, List<Artikel> typenZuordnen)
    {
      var back = ProjektTypDB.TypenProjektZuordnen(projekt, typenZuordnen);
      SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);
      return back;
    }
  }
}
