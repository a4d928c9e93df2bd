/*
 * Sets up the assignment of activity types (Artikel) to employees. The facade supplies the
 * employees, sorted by FullName, and the assigned and unassigned types. Types are shown by Name
 * and matched by ID. Zuordnung does the loading and saving.
 */
using System.Linq;
using System.Windows;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>The activity types of each employee.</summary>
    public partial class wndMitarbeiterTypen : Window
    {
        public wndMitarbeiterTypen()
        {
            InitializeComponent();
            SingletonBusinessFacade bf = SingletonBusinessFacade.Instance;
            // The instance is not stored; the window keeps it alive through the event handlers it
            // subscribes.
            new Zuordnung<Mitarbeiter, Artikel>(this, listLinks, listRechts, btnSave)
            {
                Links = () => bf.ErmittleMitarbeiter().OrderBy(m => m.FullName),
                NameLinks = m => m.FullName,
                NameRechts = a => a.Name,
                IdRechts = a => a.ID,
                Zugeordnet = bf.ErmittleMitarbeiterZugeordneteTypen,
                NichtZugeordnet = bf.ErmittleMitarbeiterNichtZugeordneteTypen,
                Zuordnen = bf.TypenMitarbeiterZuordnen,
                NichtZuordnen = bf.MitarbeiterTypenNichtZuordnen
            };
        }
    }
}
