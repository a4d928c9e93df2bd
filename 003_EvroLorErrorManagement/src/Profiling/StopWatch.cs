using System;

namespace EvroLor.ErrorManagement.Profiling
{
    /// <summary>
    /// Wall-clock stopwatch based on DateTime.Now; durations are kept as DateTime values whose
    /// Ticks hold the length, with TimeSpan copies, so system clock changes shift the results.
    /// </summary>
    public class StopWatch
    {
        private bool _IsRunning;
        private bool _Finished;
        private bool _LapTaken;
        private DateTime _Start;
        private DateTime _StartLap;
        private DateTime _Stop;
        private DateTime _LapTime;
        private DateTime _Lap2LapTime;
        private DateTime _Total;
        private TimeSpan _TotalSpan;
        private TimeSpan _LapTimeSpan;
        private TimeSpan _Lap2LapTimeSpan;
        private DateTime _ElapseTime;

        /// <summary>
        /// initializer
        /// </summary>
        public StopWatch()
        {
            _IsRunning = false;
            _Finished = false;
            _LapTaken = false;
        }//StopWatch

        /// <summary>
        /// initialization with starting immediately feature
        /// </summary>
        public StopWatch(bool StartImmediately)
            : this()
        {
            // Delegates to the parameterless constructor first, so the flags are reset before any
            // immediate start.
            if (StartImmediately) Start();
        }//StopWatch

        /// <summary>
        /// start the timer
        /// </summary>
        public DateTime Start()
        {
            _Start = DateTime.Now;
            _StartLap = new DateTime(_Start.Ticks);
            _IsRunning = true;
            // Restarting clears the lap and finished flags, so earlier totals and laps throw until
            // the next Stop or StopLapTime.
            _LapTaken = false;
            _Finished = false;
            return _Start;
        }

        /// <summary>
        /// stop the timer
        /// </summary>
        public DateTime Stop()
        {
            _Stop = DateTime.Now;
            // Throws before Start and on a second Stop, because a completed Stop clears
            // _IsRunning.
            if (!_IsRunning) throw new Exception("Timer is not running");
            _IsRunning = false;
            _Finished = true;

            // A backwards clock step would give negative ticks, which DateTime rejects, so the
            // total is clamped to zero.
            if (_Stop.Ticks > _Start.Ticks) _Total = new DateTime(_Stop.Ticks - _Start.Ticks);
            else _Total = new DateTime(0);

            _TotalSpan = new TimeSpan(_Total.Ticks);
            return _Total;
        }


        public void StopLapTime()
        {
            DateTime LapStop = DateTime.Now;

            if (!_IsRunning) throw new Exception("StopWatch timer is not running");

            _LapTaken = true;
            
            // LapTime counts from Start and LapToLapTime from the previous lap, or from Start for
            // the first lap; laps at 100 and 250 ms give 250 and 150 for the second. A negative
            // difference is not clamped here and makes the DateTime constructor throw
            // ArgumentOutOfRangeException.
            _LapTime = new DateTime(LapStop.Ticks - _Start.Ticks);
            _LapTimeSpan = new TimeSpan(_LapTime.Ticks);
            
            _Lap2LapTime = new DateTime(LapStop.Ticks - _StartLap.Ticks);
            _Lap2LapTimeSpan = new TimeSpan(_Lap2LapTime.Ticks);
            // Taking a lap does not stop the watch; the run continues.
            _StartLap = new DateTime(LapStop.Ticks);
        }

        /// <summary>
        /// total time ticks start -> stop
        /// </summary>
        public DateTime TotalTime
        {
            get
            {
                // All Total getters are readable only after Stop and until the next Start.
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _Total;
            }
        }

        /// <summary>
        /// total time ticks start -> stop
        /// </summary>
        public long TotalTicks
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _Total.Ticks;
            }
        }



        /// <summary>
        /// total time milliseconds start -> stop
        /// </summary>
        public double TotalMilliSeconds
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _TotalSpan.TotalMilliseconds;
            }
        }

        /// <summary>
        /// total time seconds start -> stop
        /// </summary>
        public double TotalSeconds
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _TotalSpan.TotalSeconds;
            }
        }

        /// <summary>
        /// total time minutes start -> stop
        /// </summary>
        public double TotalMinutes
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _TotalSpan.TotalMinutes;
            }
        }

        /// <summary>
        /// total time hours start -> stop
        /// </summary>
        public double TotalHours
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _TotalSpan.TotalHours;
            }
        }

        /// <summary>
        /// total time days start -> stop
        /// </summary>
        public double TotalDays
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been started or has not been stopped");
                return _TotalSpan.TotalDays;
            }
        }

        /// <summary>
        /// get the time of lap timer, NOTE: will only have a value
        /// if StopLapTime was called first
        /// </summary>
        public DateTime LapTime
        {
            get
            {
                if (!_LapTaken) throw new Exception("Lap time not stopped");
                return _LapTime;
            }
        }

        /// <summary>
        /// get the time of lap timer, NOTE: will only have a value
        /// if StopLapTime was called first
        /// </summary>
        public DateTime LapToLapTime
        {
            get
            {
                if (!_LapTaken) throw new Exception("Lap time not stopped");
                return _Lap2LapTime;
            }
        }

        /// <summary>
        /// get the time of lap timer in timespan format, 
        /// NOTE: will only have a value if StopLapTime 
        /// was called first
        /// </summary>
        public TimeSpan LapTimeSpan
        {
            get
            {
                if (!_LapTaken) throw new Exception("Lap time not stopped");
                return _LapTimeSpan;
            }
        }

        /// <summary>
        /// get the time of lap timer in timespan format, 
        /// NOTE: will only have a value if StopLapTime 
        /// was called first
        /// </summary>
        public TimeSpan LapToLapTimeSpan
        {
            get
            {
                if (!_LapTaken) throw new Exception("Lap time not stopped");
                return _Lap2LapTimeSpan;
            }
        }

        /// <summary>
        /// is the watch currently running
        /// </summary>
        public bool Started
        {
            // True only between Start and Stop, not whenever the watch has ever run.
            get { return _IsRunning; }
        }

        /// <summary>
        /// has the watch been stopped
        /// </summary>
        public bool Stopped
        {
            get { return _Finished; }
        }

        /// <summary>
        /// has the lap time been stopped
        /// </summary>
        public bool LapTimeStopped
        {
            get { return _LapTaken; }
        }

        /// <summary>
        /// get the time at which the watch was started
        /// </summary>
        public DateTime StartTime
        {
            get
            {
                // Readable while running or after Stop.
                if (!_IsRunning && !_Finished) throw new Exception("Timer has not been started");
                return _Start;
            }
        }

        /// <summary>
        /// get the time at which the watch was stopped
        /// </summary>
        public DateTime StopTime
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been stopped");
                return _Stop;
            }
        }

        /// <summary>
        /// get the total timespan ( same as time but in TimeSpan format )
        /// </summary>
        public TimeSpan TotalTimeSpan
        {
            get
            {
                if (!_Finished) throw new Exception("Timer has not been stopped");
                return _TotalSpan;
            }
        }

        /// <summary>
        /// time at which the test should fail, out of this timers control.
        /// </summary>
        public DateTime ElapseTime
        {
            set { _ElapseTime = value; }
            get { return _ElapseTime; }
        }


        /// <summary>
        /// Determine if the test has failed.  
        /// Requires an elapse time to be set
        /// otherwise it will always return false.  
        /// Use ElapseTime property to set fail time.
        /// </summary>
        public bool TimeElapsed
        {
            // An unset ElapseTime is DateTime.MinValue, so this returns true until a fail time is
            // set.
            get { return DateTime.Now > _ElapseTime; }
        }

        /// <summary>
        /// Reads the time since the last Start without stopping the watch and without a running
        /// check. Before any Start it measures from DateTime.MinValue, and after Stop it keeps
        /// growing. Convert.ToInt64 rounds half to even, so 2.5 ms gives 2 and 3.5 ms gives 4.
        /// </summary>
        public long CurrentElapsedMilliseconds
        {
            get
            {
                DateTime now = DateTime.Now;
                TimeSpan ts = new TimeSpan(now.Ticks - this._Start.Ticks);
                return Convert.ToInt64(ts.TotalMilliseconds);
            }
        }
    }
}
