/*
 * Plain data holder for a span given by StartDate and EndDate, plus a tag text and a URL. Nothing
 * checks that EndDate follows StartDate.
 */
using System;

namespace Evrolor.Common
{
    public class TaggedTimeSpan
    {
        /// <summary>
        /// Starts at DateTime.MinValue, the same value the unset EndDate has.
        /// </summary>
        private DateTime _startdate = new DateTime();
        public  DateTime StartDate
        {
            get { return _startdate; }
            set { _startdate = value; }
        }
        
        private DateTime _enddate;
        public  DateTime EndDate
        {
            get { return _enddate; }
            set { _enddate = value; }
        }

        private string _tag;
        public  string Tag
        {
            get { return _tag; }
            set { _tag = value; }
        }

        private string _url;
        public string Url
        {
            get { return _url; }
            set { _url = value; }
        }
    }
}
