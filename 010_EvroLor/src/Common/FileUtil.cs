using System;
using System.Diagnostics;
using System.IO;

namespace Evrolor.Common
{
    public static class FileUtil
    {
        /// <summary>
        /// Opens the file or web address with the program the system has for it.
        /// </summary>
        public static void DefaultLaunch(string fileOrUrl)
        {
            Process.Start(new ProcessStartInfo(fileOrUrl) { UseShellExecute = true });
        }

        /// <summary>
        /// Shows the file selected in the file manager (Windows Explorer).
        /// </summary>
        public static void ExploreFile(string path)
        {
            Process.Start(new ProcessStartInfo("explorer.exe", "/select,\"" + path + "\"") { UseShellExecute = true });
        }

        /// <summary>
        /// The network (UNC) form of a path on a mapped drive. Mapped drives are a Windows
        /// network feature that is not available here, so the path comes back as it is.
        /// </summary>
        public static string GetUNCPath(string path)
        {
            return path;
        }

        /// <summary>
        /// True when the existing file cannot be opened for exclusive read and write, i.e. another
        /// process holds it open. A missing file is not in use.
        /// </summary>
        public static bool IsFileInUse(string path)
        {
            if (!File.Exists(path))
                return false;
            try
            {
                using (new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                }
                return false;
            }
            catch (IOException)
            {
                return true;
            }
        }

        /// <summary>
        /// The path itself, or, when another process holds that file open, a path beside it with a
        /// unique suffix (TmpMonatsbericht.pdf becomes TmpMonatsbericht_&lt;guid&gt;.pdf).
        /// </summary>
        public static string GetUnusedPath(string path)
        {
            if (!IsFileInUse(path))
                return path;
            return Path.Combine(Path.GetDirectoryName(path), Path.GetFileNameWithoutExtension(path) + "_" + Guid.NewGuid().ToString("N") + Path.GetExtension(path));
        }
    }
}
