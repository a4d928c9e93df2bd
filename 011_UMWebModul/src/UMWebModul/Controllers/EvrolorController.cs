using System;
using System.Web.Mvc;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Logic;

namespace UMWebModul.Controllers
{
    /// <summary>
    /// Base class of the module's controllers.
    /// </summary>
    public class EvrolorController : Controller
    {
        /// <summary>
        /// Whether the licence enables time tracking; its absence-day entries then follow the time-tracking rules.
        /// </summary>
        public static bool ZEIsActive()
        {
            return SingletonBusinessFacade.Instance.IsZeiterfassungAktiviert();
        }

        /// <summary>
        /// A time-tracking absence day may not be booked into a month already closed for its user; false and the
        /// message then.
        /// </summary>
        protected bool CheckZEEintrag(ref string msg, CalendarEntry entry)
        {
            if (SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(entry.User.ID, entry.EntryStart))
            {
                string monat = entry.EntryStart.ToString("MMMM yyyy");
                msg = "Kein Eintrag möglich - Monat (" + monat + ") bereits abgeschlossen / Entry not possible - Month (" + monat + ") has already been closed";
                return false;
            }
            return true;
        }
    }
}
