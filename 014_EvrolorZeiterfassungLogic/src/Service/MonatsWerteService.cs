/*
 * Gets an employee's monthly report values for one month from the shared business facade,
 * optionally including surcharges.
 */
using System;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Logic.Service
{
  public class MonatsWerteService
  {
    

    public static MonatsAllWerte GetMonatsWerte(Mitarbeiter mitarbeiter, DateTime monath, bool isZuschlagNeed)
    {
      return SingletonBusinessFacade.Instance.GetData4Monatsbericht(mitarbeiter, monath, isZuschlagNeed);
    }
  }
}
