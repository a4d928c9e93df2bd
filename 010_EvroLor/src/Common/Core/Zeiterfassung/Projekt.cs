/*
 * Plain data holder for a project's id, description and active flag.
 */
using Evrolor.Zeiterfassung.Data;


namespace Evrolor.Common.Core.Zeiterfassung
{
    public class Projekt
    {
        public int Id { get; set; }
        public string Bezeichnung { get; set; }
        public bool Aktiv { get; set; }
    }        
}
