/*
 * Holds one schedule entry's settings: one flag per weekday, a name, a row number, a time and an
 * optional base time. SetSelected fills the weekday flags from a dictionary keyed by weekday
 * number.
 */
using System;
using System.Collections.Generic;
using System.Windows;

namespace Evrolor.Common.Core
{
    public class TerminEinheitDef
    {
        public bool MontagAusgewaehlt { set; get; }
        public bool DienstagAusgewaehlt { get; set; }
        public bool MittwochAusgewaehlt { set; get; }
        public bool DonnerstagAusgewaehlt { set; get; }
        public bool FreitagAusgewaehlt { set; get; }
        public bool SamstagAusgewaehlt { set; get; }
        public bool SonntagAusgewaehlt { set; get; }
        public System.DateTime? BaseTime { set; get; }
        public System.DateTime Time { get; set; }
        public string Name { set; get; }
        public int Row { set; get; }
        /// <summary>
        /// Keys are System.DayOfWeek values as int (Sunday 0, Monday 1 … Saturday 6). For example,
        /// {1: true, 6: true, 9: true} leaves only Monday and Saturday set, and key 9 matches no
        /// day and is ignored.
        /// </summary>
        public void SetSelected(Dictionary<int, bool> selected)
        {
            // All seven flags are cleared first, so any weekday missing from the dictionary ends
            // up false rather than keeping an earlier value.
            MontagAusgewaehlt = false;
            DienstagAusgewaehlt = false;
            MittwochAusgewaehlt = false;
            DonnerstagAusgewaehlt = false;
            FreitagAusgewaehlt = false;
            SamstagAusgewaehlt = false;
            SonntagAusgewaehlt = false;



            foreach (int k in new List<int>(selected.Keys))
            {
                bool v = false;
                if (selected.TryGetValue(k, out v))
                {
                    if (k == (int)DayOfWeek.Monday)
                        MontagAusgewaehlt = v;
                    if (k ==(int) DayOfWeek.Tuesday)
                        DienstagAusgewaehlt = v;
                    if (k == (int)DayOfWeek.Wednesday)
                        MittwochAusgewaehlt = v;
                    if (k == (int)DayOfWeek.Thursday)
                        DonnerstagAusgewaehlt = v;
                    if (k == (int)DayOfWeek.Friday)
                        FreitagAusgewaehlt = v;
                    if (k == (int)DayOfWeek.Saturday)
                        SamstagAusgewaehlt = v;
                    if (k == (int)DayOfWeek.Sunday)
                        SonntagAusgewaehlt = v;

                }
            }


        }


    }
}
