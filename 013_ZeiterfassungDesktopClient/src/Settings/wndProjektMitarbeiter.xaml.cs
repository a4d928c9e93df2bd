/*
 * Sets up the assignment of employees to projects. The facade supplies the projects, sorted by
 * Bezeichnung, and the employees assigned to the chosen project and those not assigned. Employees
 * are shown by FullName and matched by ID. Zuordnung does the rest.
 */
using System.Linq;
using System.Windows;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>The employees of each project.</summary>
    public partial class wndProjektMitarbeiter : Window
    {
        public wndProjektMitarbeiter()
        {
            InitializeComponent();
            SingletonBusinessFacade bf = SingletonBusinessFacade.Instance;
            // The instance is not stored; the handlers it subscribes on this window and its lists
            // keep it alive.
            new Zuordnung<Projekt, Mitarbeiter>(this, listLinks, listRechts, btnSave)
            {
                Links = () => bf.ErmittleProjekte().OrderBy(p => p.Bezeichnung),
                NameLinks = p => p.Bezeichnung,
                NameRechts = m => m.FullName,
                IdRechts = m => m.ID,
                Zugeordnet = bf.ErmittleZugeordneteMitarbeiter,
                NichtZugeordnet = bf.ErmittleNichtZugeordneteMitarbeiter,
                Zuordnen = bf.MitarbeiterProjektZuordnen,
                NichtZuordnen = bf.MitarbeiterProjektNichtZuordnen
            };
        }
    }
}
