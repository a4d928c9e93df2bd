/*
 * Adds a date within the wanted week and the chosen Mitarbeiter to BasisBerichtOptionen, as plain
 * unchecked auto-properties.
 */
using Evrolor.Zeiterfassung.Data;
using System;

namespace Evrolor.Common.Core.Zeiterfassung.Berichte
{
  public class BerichtOptionenWochentlichKleinstarbeitnehmer : BasisBerichtOptionen
  {
    public DateTime TagInDerWoche
    {
      get;
      set;
    }

    public Mitarbeiter MaAusgewaehlt
    {
      get;
      set;
    }
  }
}
