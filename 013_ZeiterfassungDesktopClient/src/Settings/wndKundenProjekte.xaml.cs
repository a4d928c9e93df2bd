/*
 * Sets up the assignment of projects to customers. The facade supplies the customers, sorted by
 * Bezeichnung, and the assigned and unassigned projects. Projects are matched by Id. All loading
 * and saving is done by Zuordnung.
 */
using System.Linq;
using System.Windows;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>The projects of each customer.</summary>
    public partial class wndKundenProjekte : Window
    {
        public wndKundenProjekte()
        {
            InitializeComponent();
            SingletonBusinessFacade bf = SingletonBusinessFacade.Instance;
            // The instance is not stored; it lives on through the handlers it subscribes to this
            // window and its controls.
            new Zuordnung<Kunde, Projekt>(this, listLinks, listRechts, btnSave)
            {
                Links = () => bf.ErmittleKunden(true).OrderBy(k => k.Bezeichnung),
                NameLinks = k => k.Bezeichnung,
                NameRechts = p => p.Bezeichnung,
                IdRechts = p => p.Id,
                Zugeordnet = bf.ErmittleZugeordneteProjekte,
                NichtZugeordnet = bf.ErmittleNichtZugeordneteProjekte,
                Zuordnen = bf.ProjekteKundenZuordnen,
                NichtZuordnen = bf.ProjektKundenNichtZuordnen
            };
        }
    }
}
