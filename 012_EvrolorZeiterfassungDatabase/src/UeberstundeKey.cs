/*
 * Holds the five values that identify an overtime entry and tests whether a given set of values
 * matches them, comparing the date by calendar day only.
 */
using Evrolor.Zeiterfassung.Data.Overtime;
using System;

namespace Evrolor.Zeiterfassung.Database
{
	public class UeberstundeKey
	{
		public bool IsProTag;
		public DateTime Date;
		public UeberstundenkontoTyp KontoTyp;
		public UberstundenEintragArt Art;
		public bool ZukunftGleichTageImSaldo;

		public UeberstundeKey(bool isProTag, DateTime date, UeberstundenkontoTyp kontoTyp, UberstundenEintragArt art, bool zukunftGleichTageImSaldo)
		{
			IsProTag = isProTag;
			Date = date;
			KontoTyp = kontoTyp;
			Art = art;
			ZukunftGleichTageImSaldo = zukunftGleichTageImSaldo;
		}

		/// <summary>
		/// Checks each field in turn and returns false at the first difference, so true requires
		/// all five to match.
		/// </summary>
		public bool isSame(bool isProTag, DateTime date, UeberstundenkontoTyp kontoTyp, UberstundenEintragArt art, bool zukunftGleichTageImSaldo)
		{
			if (isProTag != IsProTag) return false;
			// The time of day is ignored here, so two timestamps on the same day count as equal.
			if (date.Date != Date.Date) return false;
			if (kontoTyp != KontoTyp) return false;
			if (art != Art) return false;
			if (zukunftGleichTageImSaldo != ZukunftGleichTageImSaldo) return false;
			return true;
		}
	}
}
