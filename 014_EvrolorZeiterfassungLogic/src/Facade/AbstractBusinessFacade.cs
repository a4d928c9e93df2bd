/*
 * Gives access to Zuschlag settings by passing each save, get and delete call straight to
 * ZuschlagService; the class holds no fields, so calls need no particular order.
 */
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Logic.Service;

namespace Evrolor.Zeiterfassung.Logic.Facade
{
	public class AbstractBusinessFacade
	{
		public void SaveZuschlagEinstellungen (Zuschlag zuschlag)
		{
			ZuschlagService.SaveZuschlagEinstellungen (zuschlag);
		}

		public ZuschlagEinstellungen GetZuschlagEinstellungen ()
		{
			return ZuschlagService.GetZuschlagEinstellungen ();
		}

		public void DeleteZuschlagEinstellungen (int zuschlagId)
		{
			ZuschlagService.DeleteZuschlagEinstellungen (zuschlagId);
		}
	}
}
