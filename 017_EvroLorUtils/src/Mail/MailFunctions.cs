namespace EvroLor.Utils
{
    public static class MailFunctions
    {
        /// <summary>
        /// Fills a mail template: every "{key}" in text is replaced by value (null gives an empty
        /// text). The templates of the TextTemplate table use this form, e.g. "{applicant}".
        /// </summary>
        public static string SetTemplateParameter(string text, string key, string value)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(key))
                return text;

            return text.Replace("{" + key + "}", value ?? string.Empty);
        }
    }
}
