/*
 * Plain record of an Int32 Id, a Bezeichnung and an Aktiv flag, with no logic and no serialization
 * attributes.
 */
using System;

namespace Evrolor.Zeiterfassung.Data
{
    public class Projekt
    {
        public Int32 Id { get; set; }

        public string Bezeichnung { get; set; }

        public bool Aktiv { get; set; }

    }
}
