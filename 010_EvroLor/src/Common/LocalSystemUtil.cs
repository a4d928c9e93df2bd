/*
 * Reads facts about the running program and the local machine. These are an assembly's name and
 * version, the machine's IPv4 address found by resolving its own host name through DNS, and the
 * host name that "localhost" resolves to.
 */
using System;
using System.Reflection;
using System.Net;
using System.Linq;
using System.Net.Sockets;

namespace Evrolor.Common
{
   public class LocalSystemUtil
    {
       public static string ApplicationInfoDescription(Type typ)
        {
            AssemblyName AssemblyName = typ.Assembly.GetName();
            return  AssemblyName.Name + " v" + AssemblyName.Version.ToString();
        }
       /// <summary>
       /// Returns the first IPv4 address of the resolved host as its numeric Address value.
       /// </summary>
       public static long IPData() {
                    return Dns.GetHostEntry(Dns.GetHostName()).AddressList
                        .FirstOrDefault(ip => ip.AddressFamily == AddressFamily.InterNetwork).Address; }
       /// <summary>
       /// Returns the first IPv4 address in the resolver's order as text, and throws when the host
       /// has none.
       /// </summary>
       public static string GetLocalIPAddress()
        {
            var host = Dns.GetHostEntry(Dns.GetHostName());
            foreach (var ip in host.AddressList)
            {
                if (ip.AddressFamily == AddressFamily.InterNetwork)
                {
                    return ip.ToString();
                }
            }

            throw new Exception("No network adapters with an IPv4 address in the system!");
        }
        /// <summary>
        /// Ruft den Namen des lokalen Rechners ab.
        /// </summary>
        /// <returns></returns>
        public static string GetLocalHostName()
        {

            try
            {
                var host = Dns.GetHostEntry("localhost");
                 return host.HostName;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        
    }
}
