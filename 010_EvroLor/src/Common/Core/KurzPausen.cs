/*
 * Picks the short-break deduction that applies on a given date from definitions that take effect
 * from a start date.
 */
using Evrolor.Zeiterfassung.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Evrolor.Common.Core
{
    public  class KurzPausen
    {

        private List<PausenabzugDefinition> list;

        /// <summary>
        /// Keeps a new copy sorted with the latest gueltigVon first, so the first match in
        /// GetKurzPausen is the newest applicable definition.
        /// </summary>
        public KurzPausen(List<PausenabzugDefinition> kurzPausenDef)
        {
            list = kurzPausenDef;
            list = list.OrderByDescending(l => l.gueltigVon).ToList();
        }

        public TimeSpan GetKurzPausen(DateTime date)
        {

            if (list == null || list.Count == 0)
            {
                return new TimeSpan();
            }
            foreach (var def in list)
            {

                // Example: with definitions valid from January and from July, an August date
                // matches the July one. A date before every start gives zero.
                if (date >= def.gueltigVon)
                {
                    return TimeSpanUtil.FromDoubleHours(def.pausenabzug);

                }
            }

            return new TimeSpan();
        }
    }
}
