/*
 * Adds up elapsed milliseconds per named section with one StopWatch, then formats them as a text
 * report. Start begins timing, and Stop(id) stops the watch and adds that interval to id's total.
 * Measure ends the current section and starts the next one at once. Calling Stop when the watch is
 * not running throws from StopWatch.Stop.
 */
using System;
using System.Collections.Generic;

namespace EvroLor.ErrorManagement.Profiling
{
    public class LogWatch
    {
        private StopWatch _StopWatch;
        private Dictionary<String, Double> _ElapsedTimes;

        public LogWatch()
        {
            _StopWatch = new StopWatch();
            _ElapsedTimes = new Dictionary<String, Double>();
        }

        public void Start()
        {
            _StopWatch.Start();
        }

        public void Stop(String SectionIdentifier)
        {
            _StopWatch.Stop();

            Double LapMilliSeconds = _StopWatch.TotalMilliSeconds;
            // Repeated identifiers add up. Stop("load") after 12 ms and again after 8 ms stores 20
            // for "load".
            if (_ElapsedTimes.ContainsKey(SectionIdentifier)) _ElapsedTimes[SectionIdentifier] += LapMilliSeconds;
            else _ElapsedTimes.Add(SectionIdentifier, LapMilliSeconds);
        }

        public void Measure(String SectionIdentifier)
        {
            // Stop must come first so this interval is recorded before Start resets the watch's
            // start time.
            this.Stop(SectionIdentifier);
            this.Start();
        }

        public String GetResult(String AdditionalInfo)
        {
            String Result = "LogWatch:\nAdditional Info:" + AdditionalInfo + "\nElapsed time for each section (measured times in milliseconds):\n";

            // The total is the sum of the sections only. Time between a Stop and the next Start is
            // not counted.
            Double TotalElapsedMilliSeconds = 0;

            foreach (KeyValuePair<String, Double> MeasuredTime in _ElapsedTimes)
            {
                TotalElapsedMilliSeconds += MeasuredTime.Value;
                Result += String.Format("'{0}' \t {1} ms\n", MeasuredTime.Key, MeasuredTime.Value);
            }

            Result += String.Format("Total time measured: \t {0} ms\n", TotalElapsedMilliSeconds);

            return Result;
        }
    }
}
