/*
 * Common report options: report type, selected employees and a language string map. Lang starts as
 * an empty StringHashMap, while Mitarbeiter starts null.
 */
using EvroLor.Utils;
using Evrolor.Common.Core.Zeiterfassung.Interfaces;
using Evrolor.Zeiterfassung.Data;
using System.Collections.ObjectModel;

namespace Evrolor.Common.Core.Zeiterfassung.Berichte
{
    public class BasisBerichtOptionen
    {
        public BerichtTyp Typ {get;set;}
        public ObservableCollection<Mitarbeiter> Mitarbeiter { get; set; }
        public StringHashMap Lang { get; set; } = new StringHashMap();
    }
}
