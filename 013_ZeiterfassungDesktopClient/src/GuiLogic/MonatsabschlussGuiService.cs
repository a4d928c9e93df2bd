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
        /// Stores the closing of the month with the new standard account balance (hours), the
        /// comment and the surcharge hours entered, one month value per surcharge kind.
        /// </summary>
        public static void MonatAbschliessen(Mitarbeiter mitarbeiter, DateTime monat, decimal neuerKontostand, string kommentar, ZuschlagWerte zuschlagWerte)
        {
            SingletonBusinessFacade.Instance.MonatsabschlussSpeichern(mitarbeiter, monat, (double)neuerKontostand, kommentar,
                zuschlagWerte?.GetValuesOfMonat());
        }
    }
}
