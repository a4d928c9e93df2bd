/*
 * Holds a language's culture identifier and the path of its resource file.
 */
namespace Zeiterfassung.SyncServiceConfig
{
    public class LanguageTag
    {
        public int LCID { get; set; }
        public string sPath { get; set; }

        public LanguageTag(){}
    }
}
