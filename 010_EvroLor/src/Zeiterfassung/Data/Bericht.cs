/*
 * Wraps an StiReport together with a previewMode flag.
 */
using Stimulsoft.Report;

namespace Evrolor.Zeiterfassung.Data
{
    public class Bericht
    {
        public StiReport Report
        {
            get
            {
                // Creates an empty report on first read; assigning null makes the next read create
                // a fresh one.
                if (_report == null)
                {
                    _report = new StiReport();
                }

                return _report;
            }
            set
            {
                _report = value;
            }
        }

        public bool previewMode { get; set; }

        private StiReport _report;
    }
}
