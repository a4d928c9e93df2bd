/*
 * Describes one entry of hours for an employee on a day, tied to a calendar entry by CalEntryId,
 * with approval fields, a month-closed flag and a temporary balance. IsZahlung and
 * IsFreizeitausgleich have only getters, so implementations derive them rather than letting
 * callers set them.
 */
using System;
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Common.Core.Zeiterfassung.Interfaces
{
    public interface IZahlungAbfeiern
    {
        ulong Id { get; set; }

        ulong CalEntryId { get; set; }

        string Genehmiger { get; set; }

        DateTime GenehmigtAm { get; set; }

        string GenehmigungKommentar { get; set; }

        Mitarbeiter Mitarbeiter { get; set; }

        string MitarbeiterFullName { get; set; }

        DateTime Tag { get; set; }

        TimeSpan Stunden { get; set; }

        EventTimeTypes ZeitTyp { get; set; }

        bool Genehmigt { get; set; }

        bool IsZahlung { get; }

        bool IsFreizeitausgleich { get; }

        bool MonatAbgeschlossen { get; set; }

        TimeSpan TempKontostand { get; set; }


    }

 
}
