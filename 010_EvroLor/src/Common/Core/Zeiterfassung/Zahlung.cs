/*
 * An overtime entry whose Type is fixed at construction to UberstundenEintragArt.Auszahlen, so
 * IsZahlung reads true.
 */
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Common.Core.Zeiterfassung.Interfaces;
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Common.Core.Zeiterfassung
{
	public class Zahlung :AbstractZahlungAbfeiern
	{
        public Zahlung() : base(UberstundenEintragArt.Auszahlen) { }
    }
}
