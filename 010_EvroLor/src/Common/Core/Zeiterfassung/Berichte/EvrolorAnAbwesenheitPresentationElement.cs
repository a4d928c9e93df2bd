namespace Evrolor.Common.Core.Zeiterfassung.Berichte
{
    /// <summary>
    /// One column of the monthly attendance/absence report: a standard attribute of the
    /// employee, an attendance or absence type, or a custom attribute, with its name and type.
    /// </summary>
    public class EvrolorAnAbwesenheitPresentationElement
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public bool IsStandardAttribute { get; set; }
        public bool IsAnwAbwType { get; set; }
        public bool IsCustomAttribute { get; set; }

        /// <summary>
        /// The element itself.
        /// </summary>
        public object That
        {
            get { return this; }
        }
    }
}
