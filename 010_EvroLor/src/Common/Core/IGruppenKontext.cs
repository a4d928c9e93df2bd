using System;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// The membership of a context (an employee or a time profile) in a group (a Gruppe_Kontext
    /// row): valid from GueltigVon to GueltigBis (open when null), with its colours.
    /// </summary>
    public interface IGruppenKontext
    {
        ulong Id { get; set; }
        ulong GruppeId { get; set; }
        DateTimeOffset GueltigVon { get; set; }
        DateTimeOffset? GueltigBis { get; set; }
        bool Aktiv { get; set; }
        int vFarbe { get; set; }
        int hFarbe { get; set; }
    }
}
