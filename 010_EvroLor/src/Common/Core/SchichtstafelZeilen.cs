/*
 * Rows and cells for a shift grid, where each cell holds a day, its shift, a group member and span
 * sizes.
 */
using System;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;

namespace Evrolor.Common.Core
{
    public class SchichtZeile : PropertyChangedBase
    {
        /// <summary>
        /// Starts as an empty collection, so cells can be added at once.
        /// </summary>
        public ObservableCollection<SchichtZelle> Zellen { get; set; } = new ObservableCollection<SchichtZelle>();
    }
    public class SchichtZelle : PropertyChangedBase
    {
        public string Kurzbezeichnung { get; set; }
        public DateTime Tag { get; set; }
        public int RowCount { get; set; }
        public int ColumnCount { get; set; }
        public Schicht Schicht { get; set; }
        public GruppenMitarbeiter GruppenMitarbeiter { get; set; }
    }
}
