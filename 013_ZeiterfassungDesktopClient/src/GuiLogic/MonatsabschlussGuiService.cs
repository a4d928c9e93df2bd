using System;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils;

namespace Zeiterfassung.DesktopClient.GuiLogic
{
    /// <summary>
    /// Closing an employee's month (WndMonatsabschluss).
    /// </summary>
    public static class MonatsabschlussGuiService
    {
        /// <summary>
        /// Stores the new standard account balance (hours) of the month with the comment, then the
        /// closing of the month with the surcharge hours entered, one month value per surcharge kind.
        /// </summary>
        public static void MonatAbschliessen(Mitarbeiter mitarbeiter, DateTime monat, decimal neuerKontostand, string kommentar, ZuschlagWerte zuschlagWerte)
        {
            SingletonBusinessFacade.Instance.SetKontostandUeberstunden(mitarbeiter.ID, monat, (double)neuerKontostand, kommentar);
            SingletonBusinessFacade.Instance.MonatsabschlussSpeichern(mitarbeiter, monat, (double)neuerKontostand, kommentar,
                zuschlagWerte?.GetValuesOfMonat());
        }
    }
}
