using System.Security;

namespace Evrolor.Common
{
    public static class XmlUtil
    {
        /// <summary>
        /// Escapes the text for XML element content and attributes: &amp; &lt; &gt; &quot; and
        /// &apos;; null gives null.
        /// </summary>
        public static string XMLEncode(string text)
        {
            return SecurityElement.Escape(text);
        }
    }
}
