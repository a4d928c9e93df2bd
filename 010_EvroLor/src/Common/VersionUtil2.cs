using System;

namespace Evrolor.Common
{
    /// <summary>
    /// VersionUtil's comparison for two version texts.
    /// </summary>
    public static class VersionUtil2
    {
        /// <summary>
        /// As VersionUtil.IsVersionLarger, with the current version given as text ("4.2.9").
        /// </summary>
        public static bool? IsVersionLarger(string newVersion, string currentVersion)
        {
            return VersionUtil.IsVersionLarger(newVersion, new Version(currentVersion));
        }
    }
}
