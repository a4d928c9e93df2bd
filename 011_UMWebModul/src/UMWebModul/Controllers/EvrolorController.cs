using System.Web.Mvc;

namespace UMWebModul.Controllers
{
    /// <summary>
    /// Base class of the module's controllers.
    /// </summary>
    public class EvrolorController : Controller
    {
    }
}
