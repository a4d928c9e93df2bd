/*
 * Provides department lookups for the time-tracking logic: per-department settings that are cached
 * and reconciled with the global settings, flat and hierarchical department lists with their
 * employees loaded, display names for a context, and the next higher context in the chain
 * employee, department, global. Settings are cached in GlobalCache under its own lock. The
 * department lists are rebuilt from the user-management singleton or AbteilungDB on every call.
 * The hierarchical list is filled depth-first by a recursive helper, and two private helpers
 * search the department tree from AbteilungDB for the older parent lookup.
 */
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Database;
using Zeiterfassung.DataAccess;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    /// <summary>
    /// Klasse AbteilungService
    /// </summary>
    public class AbteilungService
    {

        /// <summary>
        /// Methode GetAbteilungEinstellungen
        /// </summary>
        /// <param name="abteilungId"></param>
        /// <returns></returns>
        public static Data.Einstellungen.AbteilungEinstellungen GetAbteilungEinstellungen(ulong abteilungId)
        {
            // The whole read, compute and store sequence runs under the cache's lock, so two
            // threads asking for the same uncached department compute it one after the other and
            // the second one finds the first one's entry.
            lock (GlobalCache.Instance.EinstellungenDerAbteilung_lock)
            {
                Data.Einstellungen.AbteilungEinstellungen einstellungen = null;

                // On a cache hit the stored object is returned as it is; callers get that same
                // instance, so changing it changes what later callers see.
                if (!GlobalCache.Instance.EinstellungenDerAbteilung.TryGetValue(abteilungId, out einstellungen))
                {
                    // Einstellungen lesen
                    einstellungen = EinstellungenService.ErmittleEinstellungen(abteilungId, Data.KontextTyp.Abteilung) as Data.Einstellungen.AbteilungEinstellungen;

                    // prüfen ob zeiterfassung abteilungsabhängig aktiviert ist
                        // wenn nicht, dann die globalen Einstellungen übernehmen
                    Data.Einstellungen.GlobaleEinstellungen globaleEinstellungen = EinstellungenService.ErmittleGlobaleEinstellungen();

                    // A department can only be active when the global setting is active too: an
                    // active department with inactive global settings becomes inactive, and the
                    // date check below is then skipped.
                    if (einstellungen.ZeiterfassungAktiv && !globaleEinstellungen.ZeiterfassungAktiv)
                    {
                        //Zeiterfassung auf abteilung ist aktiv, aber die gloabbelen einstellungen sind nicht aktiv
                        einstellungen.ZeiterfassungAktiv = false;
                    }

                    // The department's start date is clamped so it is never earlier than the
                    // global start date: a department starting on day 5 with global from day 12
                    // becomes day 12, while day 20 stays day 20. Nothing changes when either date
                    // is missing.
                    if (einstellungen.ZeiterfassungAktiv)
                    { // wenn Zeiterfassung an dieser Stelle aktiv ist, dann...
                        //...prüfen, ob Einstellungen für zeiterfassung gesetzt sind und globabe einstellungen aktiv sind
                        if (einstellungen.ZeiterfassungAktivSeit.HasValue && globaleEinstellungen.ZeiterfassungAktiv)
                        {
                            //gibt es die globabe datum für die zeiterfassung aktivieren
                            if (globaleEinstellungen.ZeiterfassungAktivSeit.HasValue)
                            {
                                //und gebe es das datum für die zeiterfassung auf eine abteilung
                                if (einstellungen.ZeiterfassungAktivSeit.Value < globaleEinstellungen.ZeiterfassungAktivSeit.Value)
                                {
                                    //wenn das datum für die zeiterfassung auf die abteilung  früher ist, setze dann den globabe sperrdatum
                                    einstellungen.ZeiterfassungAktivSeit = globaleEinstellungen.ZeiterfassungAktivSeit;
                                }
                            }
                        }
                    }

                    // The settings are stored only after reconciliation, so the cache holds the
                    // adjusted values; any exception from Add is discarded and the computed
                    // settings are returned anyway.
                    try
                    {
                        GlobalCache.Instance.EinstellungenDerAbteilung.Add(abteilungId, einstellungen);
                    }
                    catch
                    {
                    }
                }

                return einstellungen;
            }
        }

        /// <summary>
        /// Reads the department's settings straight from EinstellungenService without the cache and
        /// without the reconciliation against the global settings done above, passing the two
        /// switches through unchanged.
        /// </summary>
        public static Data.Einstellungen.AbteilungEinstellungen GetAbteilungEinstellungenForTemp(ulong abteilungId, bool? SwitchAlgemeinEinstellungen, bool? SwitchUberstundenEinstellungen )
        {   
            // Einstellungen lesen
            return EinstellungenService.ErmittleEinstellungen(abteilungId, Data.KontextTyp.Abteilung,false,true,SwitchAlgemeinEinstellungen,SwitchUberstundenEinstellungen) as Data.Einstellungen.AbteilungEinstellungen;
         }

        /// <summary>
        /// Methode ErmittleAlleAbteilungen
        /// </summary>
        /// <returns></returns>
        public static List<Data.Abteilung> ErmittleAlleAbteilungen()
        {
            List<Data.Abteilung> result = new List<Data.Abteilung>();

            // The authorised organisational units are loaded only when the manager's list is
            // empty; otherwise the list already held by SingletoneUM4 is reused.
            if(SingletoneUM4.Instance.am.AuthOrgUnits.Count == 0)
            {
                SingletoneUM4.Instance.am.LoadAuthOrgUnits();
            }
            List<OrganisationalUnit> Ou = SingletoneUM4.Instance.am.AuthOrgUnits.FlattenTree().ToList() ;
            // Each unit of the flattened tree is mapped through
            // AbteilungDB.GetZeiterfassungAbteilung, then wrapped in a department whose employees
            // are loaded with false as the second argument; the result keeps the order of
            // FlattenTree.
            foreach (Data.OrganisationalUnit ou in Ou.ConvertAll<Data.OrganisationalUnit>(ou => AbteilungDB.GetZeiterfassungAbteilung(ou))) 
            {
                Data.Abteilung abt = new Data.Abteilung(ou);


                MitarbeiterService.MitarbeiterNachladen(abt, false);
                result.Add(abt);
            }

            return result;
        }
        /// <summary>
        /// Returns the whole organisational tree as a flat list in depth-first pre-order, starting
        /// with the root unit of ID 0, each entry carrying its level, parent ID, colon-joined path
        /// name and loaded employees; appVisible is passed on to every MitarbeiterNachladen call.
        /// </summary>
        public static List<Data.Abteilung> ErmittleAlleAbteilungenHierarchisch(int appVisible = 1)
        {
            List<Data.Abteilung> result = new List<Data.Abteilung>();

            List<Data.TreeOrganisationalUnit> orgUnitsTree = SingletoneUM4.Instance.am.GetFullOrgUnitTree().ConvertAll<Data.TreeOrganisationalUnit>(au => AbsenceManagementConversions.ToZeiterfassungTreeOrganisationalUnit(au));

            // Stamm-Abteilung (Id=0) des Baumes finden
            Data.Abteilung abtRoot = new Data.Abteilung();
            // First throws InvalidOperationException when no unit has ID 0, so the tree must
            // contain that root.
            Data.TreeOrganisationalUnit outree = orgUnitsTree.First(o => o.ID == 0);//die Stammabteilung
            abtRoot.Bezeichnung = outree.Name;
            abtRoot.ID = 0;
            abtRoot.Level = outree.TreeLevel;
            abtRoot.ParentId = (ulong)outree.ParentID;
            // The root's path name is only its own name; each child appends its name to its
            // parent's path.
            abtRoot.HierarchischeBezeichnung = abtRoot.Bezeichnung;
            MitarbeiterService.MitarbeiterNachladen(abtRoot, true, appVisible);
            result.Add(abtRoot);

            return AddKinderabteilungen2List(result, abtRoot.HierarchischeBezeichnung, outree, orgUnitsTree, appVisible);
        }

       

        /// <summary>
        /// Methode GetParentOrganizationalUnitID
        /// </summary>
        /// <param name="unitId"></param>
        /// <returns></returns>
        public static int GetParentOrganisationalUnitID(int unitId)
        {
            return AbteilungDB.GetParentOrganisationalUnitID(unitId);
        }

        /// <summary>
        /// Appends each direct child of abtTree and then, before the next sibling, all of that
        /// child's descendants, so a child always follows its parent. For root R with children A
        /// and B, and A with child C, the order after R is A, C, B, and C's path name is R:A:C. The
        /// list passed in is the one returned, so the reassignment keeps the same list.
        /// </summary>
        private static List<Data.Abteilung> AddKinderabteilungen2List(List<Data.Abteilung> result, string parentHierarchischebezeichnung, Data.TreeOrganisationalUnit abtTree, List<Data.TreeOrganisationalUnit> orgUnitsTree, int appVisible)
        {
            // Kinderabteilungen
            foreach (Data.TreeOrganisationalUnit orgUnitCh in abtTree.DirectChildren)
            {
                Data.Abteilung abtChild = new Data.Abteilung(orgUnitCh);

                // Level und ParentID
                abtChild.Level = orgUnitCh.TreeLevel;
                abtChild.ParentId = (ulong)orgUnitCh.ParentID;

                // hierarchische Bezeichnung
                abtChild.HierarchischeBezeichnung = parentHierarchischebezeichnung + ":" + abtChild.Bezeichnung;

                //Mitarbeiter 
                MitarbeiterService.MitarbeiterNachladen(abtChild, true, appVisible);

                // Einfügen
                result.Add(abtChild);

                result = AddKinderabteilungen2List(result, abtChild.HierarchischeBezeichnung, orgUnitCh, orgUnitsTree, appVisible);
            }

            return result;
        }

        /// <summary>
        /// Returns the unit's name for a department, the employee's full name for an employee, the
        /// enum name for the global context and an empty string for any other type. The department
        /// ID is cast to int, so the public AbteilungDB overload is called.
        /// </summary>
        public static string GetKontextObjectFullName(Data.Kontext kontext)
        {
            string name = string.Empty;
            if (kontext.Typ == Data.KontextTyp.Abteilung)
            {
                var orgUnit = GetAbteilung((int) kontext.Id);
                 name = orgUnit.Name;
            }
            else if (kontext.Typ == Data.KontextTyp.Mitarbeiter)
            {
                var user = MitarbeiterService.GetMitarbeiter(kontext.Id);
                name = user.FullName;
            }
            else if (kontext.Typ == Data.KontextTyp.Global)
            {
                name = Data.KontextTyp.Global.ToString();
            }
            return name;
        }

        /// <summary>
        /// Methode GetUebergeordnetesKontext
        /// </summary>
        /// <param name="kontextId"></param>
        /// <param name="kontextTyp"></param>
        /// <returns></returns>
        public static Data.Kontext GetUebergeordnetesKontext(ulong kontextId, Data.KontextTyp kontextTyp)
        {
            // Starts as a new Kontext and is returned unchanged for any type that is not employee,
            // department or global.
            Data.Kontext übergeordnetesKontext = new Data.Kontext();

            if (kontextTyp.IsMitarbeiter())
            {
                List<Data.Abteilung> mitarbeiterAbteilungen = MitarbeiterService.GetAbteilungenDesMitarbeiters(kontextId);
                if (mitarbeiterAbteilungen.Count > 0)
                {
                    //Die letzte Abteilung aus der Liste wird übernommen. Da die Abteilungen oft hierarchisch sortiert sind, kann der letzte Eintrag
                    // die übergeordnetste Abteilung sein.
                    übergeordnetesKontext.Id = (ulong)mitarbeiterAbteilungen[mitarbeiterAbteilungen.Count - 1].ID;
                    übergeordnetesKontext.Typ = Data.KontextTyp.Abteilung;
                }
                else
                {
                    übergeordnetesKontext.Typ = Data.KontextTyp.Null;

                }
            }
            else if (kontextTyp.IsAbteilung())
            {
                // Department 0 is the tree root, whose next higher level is the global context.
                if (kontextId == 0)
                {
                    übergeordnetesKontext.Typ = Data.KontextTyp.Global;
                    übergeordnetesKontext.Id = 0;
                }
                else
                {
                    // The unit from GetAbteilung gets its Parent from the node with the same ID in
                    // the flattened full tree; if no node matches, Parent stays as GetAbteilung
                    // returned it.
                    var orgUnit = GetAbteilung((int) kontextId);
                    var tree = GetAbteilungsBaum();
                    foreach (var oe in tree.FlattenTree().ToArray())
                    {
                        if (oe.ID == (int) kontextId)
                        {
                            orgUnit.Parent = oe.Parent;
                            break;
                        }
                    }

                    if (orgUnit != null && orgUnit.Parent != null)
                    {
                        // A parent with ID 0 is the root, which maps to the global context rather
                        // than to a department; a unit without a parent also falls back to global.
                        // Example: unit 7 under unit 3 gives department 3, and unit 3 directly
                        // under the root gives global.
                        if (orgUnit.Parent.ID == 0)
                        {
                            übergeordnetesKontext.Typ = Data.KontextTyp.Global;
                            übergeordnetesKontext.Id = 0;
                        }
                        else
                        {
                            übergeordnetesKontext.Id = (ulong) orgUnit.Parent.ID;
                            übergeordnetesKontext.Typ = Data.KontextTyp.Abteilung;
                        }
                    }
                    else
                    {
                        übergeordnetesKontext.Typ = Data.KontextTyp.Global;
                        übergeordnetesKontext.Id = 0;
                    }
                }
            }
            else if (kontextTyp.IsGlobal())
            {
                // Global is the top of the chain, so nothing lies above it.
                übergeordnetesKontext.Typ = Data.KontextTyp.Null;
            }

            return übergeordnetesKontext;
        }

        /// <summary>
        /// Follows the same chain as GetUebergeordnetesKontext for employees and the global
        /// context, but a department is resolved through the private tree search: kontextId is a
        /// ulong, so GetAbteilung(ulong) is chosen, not the int overload. The resulting department
        /// is the one holding kontextId as a direct child, or the department itself when kontextId
        /// is a top-level entry, and Null when nothing matches.
        /// </summary>
        public static Data.Kontext GetUebergeordnetesKontextOld(ulong kontextId, Data.KontextTyp kontextTyp)
        {
            Data.Kontext übergeordnetesKontext = new Data.Kontext();

            if (kontextTyp.IsMitarbeiter())
            {
                List<Data.Abteilung> mitarbeiterAbteilungen = MitarbeiterService.GetAbteilungenDesMitarbeiters(kontextId);
                if (mitarbeiterAbteilungen.Count > 0)
                {
                    //Die letzte Abteilung aus der Liste wird übernommen. Da die Abteilungen oft hierarchisch sortiert sind, kann der letzte Eintrag
                    // die übergeordnetste Abteilung sein.
                    übergeordnetesKontext.Id = (ulong)mitarbeiterAbteilungen[mitarbeiterAbteilungen.Count - 1].ID;
                    übergeordnetesKontext.Typ = Data.KontextTyp.Abteilung;
                }
                else
                {
                    übergeordnetesKontext.Typ = Data.KontextTyp.Null;

                }
            }
            else if (kontextTyp.IsAbteilung())
            {
                if (kontextId == 0)
                {
                    übergeordnetesKontext.Typ = Data.KontextTyp.Global;
                    übergeordnetesKontext.Id = 0;
                }
                else
                {
                    Data.Abteilung kontg = GetAbteilung(kontextId);
                    if (kontg != null)
                    {
                        übergeordnetesKontext.Id = (ulong)kontg.ID;
                        übergeordnetesKontext.Typ = Data.KontextTyp.Abteilung;
                    }
                    else
                    {
                        übergeordnetesKontext.Typ = Data.KontextTyp.Null;
                    }
                }
            }
            else if (kontextTyp.IsGlobal())
            {
                übergeordnetesKontext.Typ = Data.KontextTyp.Null;
            }

            return übergeordnetesKontext;
        }

        /// <summary>
        /// Public int overload backed by AbteilungDB; a ulong argument selects the private overload
        /// below instead.
        /// </summary>
        public static AbsenceOrganisationalUnit GetAbteilung(int id)
        {
            return AbteilungDB.GetAbteilung(id);
        }
        public static OrganisationalUnitList GetAbteilungsBaum()
        {
            return AbteilungDB.GetAbteilungsBaum();
        }


        /// <summary>
        /// Walks the hierarchical department list from AbteilungDB: a top-level entry with the ID
        /// is returned itself, otherwise each top-level subtree is searched by
        /// GetAbteilungHierarchisch and the first hit wins. With A(1) containing B(2) containing
        /// C(3), ID 1 returns A, ID 2 returns A and ID 3 returns B. Returns null when nothing
        /// matches.
        /// </summary>
        private static Data.Abteilung GetAbteilung(ulong kontextId)
        {
            Data.Abteilung result = null;

            List<Data.Abteilung> abteilungen = AbteilungDB.GetAlleAbteilungenHierarchisch();

            Data.Abteilung temp = null;
            foreach (Data.Abteilung abteilung in abteilungen)
            {
                if (abteilung.ID == (long) kontextId)
                {
                    temp = abteilung;
                    break;
                }
                else
                {
                    temp = GetAbteilungHierarchisch(abteilung, kontextId);
                    if (temp != null)
                    {
                        break;
                    }
                }
            }

            if (temp != null)
            {
                result = temp;
            }

            return result;
        }

        /// <summary>
        /// Returns abt, the department whose direct child has the ID, not the child itself;
        /// otherwise it recurses depth-first into each child and stops at the first non-null
        /// result. Returns null for a department without children or without a match below it.
        /// </summary>
        private static Data.Abteilung GetAbteilungHierarchisch(Data.Abteilung abt, ulong kontextId)
        {
            Data.Abteilung result = null;
            foreach (Data.Abteilung abteilung in abt.Abteilungen)
            {
                if (abteilung.ID == (long) kontextId)
                {
                    result = abt;
                    break;
                }
                result = GetAbteilungHierarchisch(abteilung, kontextId);

                if (result != null)
                {
                    break;
                }
            }

            return result;
        }
    }
}
