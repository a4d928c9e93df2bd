/*
 * An overtime entry whose Type is fixed at construction to UberstundenEintragArt.Abfeiern, so
 * IsFreizeitausgleich reads true.
 */
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Common.Core.Zeiterfassung.Interfaces;
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Common.Core.Zeiterfassung
{
    public class Abfeiern : AbstractZahlungAbfeiern
	{
		public Abfeiern():base(UberstundenEintragArt.Abfeiern)
        {
        }
	}
}
