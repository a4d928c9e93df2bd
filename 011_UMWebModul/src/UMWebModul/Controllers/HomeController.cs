/*
 * Users who already have an absence manager in session go on to the application's start page.
 * Without one, the start view is shown with a database connection error message. The About and
 * Contact actions only set fixed texts.
 */
using System.Web.Mvc;

namespace UMWebModul.Controllers
{
    public class HomeController : EvrolorController
    {
        public ActionResult Index()
        {
            if (Session["_mgr"] != null)
            {
                return RedirectToAction("Index", "Application");
            }
            else
            {
                ViewBag.Message = Resources.Resource.TXT_DB_CONNECTION_ERROR;
                return View();
            }
        }
        public ActionResult About()
        {
            ViewBag.Message = "Your app description page.";

            return View();
        }

        public ActionResult Contact()
        {
            ViewBag.Message = "Your contact page.";

            return View();
        }
    }
}
