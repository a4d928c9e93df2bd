using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using EvroLor.AbsenceManagement;
using EvroLor.DataManagement;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Logic;

namespace UMWebModul
{
    public class MvcApplication : HttpApplication
    {
        private static readonly object FacadeLock = new object();
        private static bool _facadeStarted;

        /// <summary>The database of the module: connection string UM4_DataConnectionString of web.config.</summary>
        private static string ConnectionString
        {
            get { return ConfigurationManager.ConnectionStrings["UM4_DataConnectionString"].ConnectionString; }
        }

        protected void Application_Start()
        {
            RouteTable.Routes.IgnoreRoute("{resource}.axd/{*pathInfo}");
            RouteTable.Routes.MapRoute(
                name: "Default",
                url: "{controller}/{action}/{id}",
                defaults: new { controller = "Home", action = "Index", id = UrlParameter.Optional }
            );
            StartFacade();
        }

        /// <summary>
        /// The business facade (time tracking) has one manager for the whole process; it is started once, at the
        /// application start or, when the database was not reachable then, with the next session.
        /// </summary>
        private static void StartFacade()
        {
            lock (FacadeLock)
            {
                if (_facadeStarted)
                    return;
                try
                {
                    ZEWebClientInstanceManager.AppStart(ConnectionString);
                    _facadeStarted = true;
                }
                catch (Exception e)
                {
                    AppLogManager.Error(e, "Web module: the business facade did not start");
                }
            }
        }

        /// <summary>
        /// Every session gets its own AbsenceManager under "_mgr" (not logged in yet). When the database cannot be
        /// reached, "_mgr" stays empty and the start page shows the connection error.
        /// </summary>
        protected void Session_Start()
        {
            try
            {
                using (var connection = new SqlConnection(ConnectionString))
                {
                    connection.Open();
                }
                StartFacade();
                Session["_mgr"] = new AbsenceManager(DbEngine.MSSQL, ConnectionString);
            }
            catch (Exception e)
            {
                AppLogManager.Error(e, "Web module: no connection to the database");
            }
        }
    }
}
