/*
 * Names a remote service and its path. MachineName parses ServicePath as a Uri and returns the
 * host only for a UNC path such as \\host\share, otherwise null.
 */
using System;

namespace Evrolor.Common.Services
{
    public class RemoteServiceInfo
    {
        public string ServiceName { get; set; }
        public string ServicePath { get; set; }

        public string MachineName
        {
            get
            {
                string machineName = null;

                Uri uri = new Uri(ServicePath);

                if (uri.IsUnc == true)
                {
                    machineName = uri.DnsSafeHost;
                }

                return machineName;
            }
        }
    }
}
