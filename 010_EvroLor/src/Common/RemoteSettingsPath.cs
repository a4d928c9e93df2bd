/*
 * Holds one settable path in a single shared instance. Instance creates it on first access and
 * returns that same object afterwards, so path is visible program-wide.
 */
namespace Evrolor.Common
{
    public class RemoteSettingsPath
    {
        private static RemoteSettingsPath instance;
        
        private RemoteSettingsPath() { }
        
        public static RemoteSettingsPath Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new RemoteSettingsPath();
                }
                return instance;
            }

        }
        public string path { get; set; }
    }
}
