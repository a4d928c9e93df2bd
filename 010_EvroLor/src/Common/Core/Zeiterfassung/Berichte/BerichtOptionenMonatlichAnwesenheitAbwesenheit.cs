/*
 * Adds a Von/Bis date range and a list of AnAbwesenheiten to BasisBerichtOptionen; nothing checks
 * the range, and the list stays null until set, since the constructor only calls base.
 */
using Evrolor.Zeiterfassung.Data;
using System;
using System.Collections.Generic;

namespace Evrolor.Common.Core.Zeiterfassung.Berichte
{
  public class BerichtOptionenMonatlichAnwesenheitAbwesenheit : BasisBerichtOptionen
  {
    public BerichtOptionenMonatlichAnwesenheitAbwesenheit():base()
    {
    }

    public DateTime Von
    {
      get;
      set;
    }

    public DateTime Bis
    {
      get;
      set;
    }

    public List<EvrolorAnAbwesenheitPresentationElement> AnAbwesenheiten
    {
      get;
      set;
    }

  }
}
