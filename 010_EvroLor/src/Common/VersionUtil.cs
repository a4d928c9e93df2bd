using System;
using System.Linq;

namespace Evrolor.Common
{
    /// <summary>
    /// Builds strings from parts of System.Version using each part's plain integer text.
    /// </summary>
    public static class VersionUtil
    {
        /// <summary>
        /// Gibt die aktuelle Version zurück "Major"...
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionOnlyMajor(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(version.Major);

            return sb.ToString();
        }
        /// <summary>
        /// Gibt die aktuelle Version zurück "....Minor..."
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionOnlyMinor(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(version.Minor);

            return sb.ToString();
        }
        /// <summary>
        /// Gibt die aktuelle Version zurück "......Build....."
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionOnlyBuild(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // Build and Revision are -1 when the Version was created with fewer parts. In that
            // case this returns "-1"; for example, new Version(1, 2) gives "1.2.-1" in
            // GetVersionMajorMinorBuild.
            sb.Append(version.Build);

            return sb.ToString();
        }
        /// <summary>
        /// Gibt die aktuelle Version zurück "........Revision"
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionOnlyRevision(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(version.Revision);

            return sb.ToString();
        }

        /// <summary>
        /// Gibt die aktuelle Version zurück "Major.Minor"
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionMajorMinor(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(version.Major);
            sb.Append(".");
            sb.Append(version.Minor);

            return sb.ToString();
        }

        /// <summary>
        /// Gibt die aktuelle Version zurück "Major.Minor.Build"
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionMajorMinorBuild(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(version.Major);
            sb.Append(".");
            sb.Append(version.Minor);
            sb.Append(".");
            sb.Append(version.Build);

            return sb.ToString();
        }

        /// <summary>
        /// Gibt die aktuelle Version zurück "Major.Minor.Build.Revision"
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string GetVersionMajorMinorBuildRevision(Version version)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(version.Major);
            sb.Append(".");
            sb.Append(version.Minor);
            sb.Append(".");
            sb.Append(version.Build);
            sb.Append(".");
            sb.Append(version.Revision);

            return sb.ToString();
        }

        /// <summary>
        /// Vergleicht Version UM4 Core mit der der ZES bool
        /// true -> wenn Version UM4 Core > Version ZES 
        /// false -> wnen Version UM4 < Version ZES
        /// </summary>
        /// <param name="newVersion">UM4 Core</param>
        /// <param name="currentVersion">ZES</param>
        /// <returns></returns>
        public static bool? IsVersionLarger(string newVersion, Version currentVersion)
        {
            // Compares only the first three parts and ignores any revision. For example, "4.2.10"
            // against 4.2.9 is true, and "4.2.9" against 4.2.9 is false because equal is not
            // larger. Returns null for a null currentVersion, text shorter than five characters
            // (the minimum for "a.b.c"), fewer than three parts, or a part that is not an integer.
            if (currentVersion == null)
            {
                return null;
            }

            if (!string.IsNullOrWhiteSpace(newVersion) && newVersion.Length >= 5)
                {
                try
                {
                    // Parts beyond the third are ignored. Fewer than three parts makes the index
                    // below throw, and the catch turns that into null.
                    string[] arrayNewVersion = newVersion.Split('.');
                    int newReleaseVersion = Convert.ToInt32(arrayNewVersion[2]);
                    int newSubVersion = Convert.ToInt32(arrayNewVersion[1]);
                    int newMainVersion = Convert.ToInt32(arrayNewVersion[0]);

                    if ((newMainVersion) > currentVersion.Major ||
                        ((newMainVersion == currentVersion.Major)
                        && (newSubVersion > currentVersion.Minor)) ||
                        ((newMainVersion == currentVersion.Major)
                        && (newSubVersion == currentVersion.Minor) && (newReleaseVersion > currentVersion.Build)))
                        {
                        return true;
                    }
                    return false;
                }
                catch
                {
                    return null;
                }
            }
            else
            {
                return null;
            }
        }
    }
}
